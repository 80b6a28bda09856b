' Represents one stack frame of a DebugThread to the Visual Studio debugger, and also serves as
' that frame's expression context. Code in the assembly sets the name, path, line, address and
' variable-list members, then calls CreateDebugContext. GetDocumentContext, GetCodeContext and
' EnumProperties fail while _DebugContext is Nothing. Variable views are built fresh on each
' request as StackFrameProperty objects fed from _Locals and _Parameters. ParseText wraps the
' typed text in a VariableContainerProperty inside a DebugExpression.
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Public Class DebugStackFrame
    Implements IDebugStackFrame2, IDebugExpressionContext2
    Private m_thread As DebugThread
    Private m_engine As BribeVio
    ''' <summary>
    ''' Nothing until CreateDebugContext runs, which is the only place in this class that assigns
    ''' it.
    ''' </summary>
    Friend _DebugContext As DebugDocumentContext

    ''' <summary>
    ''' Passed with the thread number to every property built here, so each property knows which
    ''' frame it belongs to.
    ''' </summary>
    Private Property _FrameNumber() As Integer

    Friend Property DocumentName() As String
    Friend Property FullPathDocumentName() As String
    Friend Property FunctionName() As String
    Friend Property LineNumber() As UInt32
    ''' <summary>
    ''' AddrMin is also the address handed to the document context in CreateDebugContext. Both
    ''' bounds are reported only through SetFrameInfo under FIF_STACKRANGE.
    ''' </summary>
    Friend Property AddrMin() As UInt32
    Friend Property AddrMax() As UInt32
    ''' <summary>
    ''' Both lists go to StackFrameProperty.UpdateVariables on each request, locals first and then
    ''' parameters, so later changes show up in the next view.
    ''' </summary>
    Friend _Parameters As New List(Of VariableInfo)
    Friend _Locals As New List(Of VariableInfo)
    Public Sub New(ByVal engine As BribeVio, ByVal thread As DebugThread, ByVal frameNumber As Integer)
        m_engine = engine
        m_thread = thread
        _FrameNumber = frameNumber
    End Sub

    Public Function GetCodeContext(ByRef ppCodeCxt As IDebugCodeContext2) As Integer Implements IDebugStackFrame2.GetCodeContext
        Dim result As Integer = VSConstants.E_FAIL
        ppCodeCxt = Nothing
        ' A document context can exist without a memory address, so both checks are needed.
        ' Otherwise the result is E_FAIL with ppCodeCxt set to Nothing.
        If _DebugContext IsNot Nothing AndAlso _DebugContext._MemoryAddress IsNot Nothing Then
            ppCodeCxt = _DebugContext._MemoryAddress
            result = VSConstants.S_OK
        End If
        Return result
    End Function

    Public Function GetDocumentContext(ByRef ppCxt As IDebugDocumentContext2) As Integer Implements IDebugStackFrame2.GetDocumentContext
        Dim result As Integer = VSConstants.E_FAIL
        ppCxt = Nothing
        If _DebugContext IsNot Nothing Then
            ppCxt = _DebugContext
            result = VSConstants.S_OK
        End If
        Return result
    End Function

    ''' <summary>
    ''' Only the first element of pFrameInfo is filled, and nRadix is not used.
    ''' </summary>
    Public Function GetInfo(ByVal dwFieldSpec As enum_FRAMEINFO_FLAGS, ByVal nRadix As UInt32, ByVal pFrameInfo() As FRAMEINFO) As Integer Implements IDebugStackFrame2.GetInfo
        SetFrameInfo(dwFieldSpec, pFrameInfo(0))
        Return VSConstants.S_OK
    End Function

    Public Function GetExpressionContext(ByRef ppExprCxt As IDebugExpressionContext2) As Integer Implements IDebugStackFrame2.GetExpressionContext
        ' The frame itself is the expression context, so ParseText below runs against this frame's
        ' thread and frame number.
        ppExprCxt = Me
        Return VSConstants.S_OK
    End Function

    Public Function GetLanguageInfo(ByRef pbstrLanguage As String, ByRef pguidLanguage As Guid) As Integer Implements IDebugStackFrame2.GetLanguageInfo
        pbstrLanguage = ConfigKeys.DORRATECLanguageName
        ' The language name comes from ConfigKeys, but the guid is always the C++ language guid.
        pguidLanguage = DebugGuids.CppLanguageGuid
        Return VSConstants.S_OK
    End Function

    Public Function GetDebugProperty(ByRef ppProperty As IDebugProperty2) As Integer Implements IDebugStackFrame2.GetDebugProperty
        ' Unlike EnumProperties, this does not check _DebugContext, so the property may receive
        ' Nothing if CreateDebugContext has not run.
        Dim v As New StackFrameProperty(m_engine, _DebugContext, m_thread.ThreadNumber, _FrameNumber)
        v.UpdateVariables(_Locals, _Parameters)
        ppProperty = v
        Return VSConstants.S_OK
    End Function

    Public Function EnumProperties(ByVal dwFields As enum_DEBUGPROP_INFO_FLAGS, ByVal nRadix As UInt32, ByRef guidFilter As Guid, ByVal dwTimeout As UInt32, ByRef pcelt As UInt32, ByRef ppEnum As IEnumDebugPropertyInfo2) As Integer Implements IDebugStackFrame2.EnumProperties
        Dim result As Integer = VSConstants.E_FAIL
        pcelt = 0
        ppEnum = Nothing
        ' Only the thread, stack and document guids produce an enumerator; every other filter
        ' returns E_NOTIMPL. Within those three, the result stays E_FAIL with pcelt 0 if there is
        ' no context or if EnumChildren leaves ppEnum Nothing.
        If guidFilter = DebugGuids.ThreadGuid OrElse guidFilter = DebugGuids.StackGuid OrElse guidFilter = DebugGuids.DocumentGuid Then
            If _DebugContext IsNot Nothing Then
                Dim v As New StackFrameProperty(m_engine, _DebugContext, m_thread.ThreadNumber, _FrameNumber)
                v.UpdateVariables(_Locals, _Parameters)
                ' Passes AllFlags and a Nothing name filter, so no attribute or name filtering is
                ' requested.
                v.EnumChildren(dwFields, nRadix, guidFilter, DebugFlags.AllFlags, Nothing, dwTimeout, ppEnum)
                If ppEnum IsNot Nothing Then
                    ' The count reported to the caller is the enumerator's own count.
                    ppEnum.GetCount(pcelt)
                    result = VSConstants.S_OK
                End If
            End If
        ElseIf guidFilter = DebugGuids.ProgramGuid Then
            result = VSConstants.E_NOTIMPL
        ElseIf guidFilter = DebugGuids.ExpressionGuid Then
            result = VSConstants.E_NOTIMPL
        Else
            result = VSConstants.E_NOTIMPL
        End If

        Return result
    End Function

    Public Function GetThread(ByRef ppThread As IDebugThread2) As Integer Implements IDebugStackFrame2.GetThread
        ppThread = m_thread
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' Serves both interfaces, so the frame name and the expression-context name are both
    ''' FunctionName.
    ''' </summary>
    Public Function GetName(ByRef pbstrName As String) As Integer Implements IDebugStackFrame2.GetName, IDebugExpressionContext2.GetName
        pbstrName = FunctionName
        Return VSConstants.S_OK
    End Function

    Public Function GetPhysicalStackRange(ByRef paddrMin As UInt64, ByRef paddrMax As UInt64) As Integer Implements IDebugStackFrame2.GetPhysicalStackRange
        paddrMin = 0
        paddrMax = 0
        ' The stack range is available only through GetInfo with FIF_STACKRANGE; this method
        ' returns zeros and E_NOTIMPL.
        Return VSConstants.E_NOTIMPL
    End Function

    ''' <summary>
    ''' No parsing takes place. The text becomes both the full name and the short name of a new
    ''' property with no value, type, attributes or parent, and it is always writable. The call
    ''' always returns S_OK with an empty error string and error position 0.
    ''' </summary>
    Public Function ParseText(ByVal pszCode As String, ByVal dwFlags As enum_PARSEFLAGS, ByVal nRadix As UInt32, ByRef ppExpr As IDebugExpression2, ByRef pbstrError As String, ByRef pichError As UInt32) As Integer Implements IDebugExpressionContext2.ParseText
        Dim result As Integer = VSConstants.E_FAIL
        ppExpr = Nothing
        pbstrError = ""
        pichError = 0

        Dim p As New VariableContainerProperty(m_engine, m_thread.ThreadNumber, _FrameNumber, pszCode, pszCode, Nothing, Nothing, 0, False, Nothing, 0)
        Dim exp As New DebugExpression(m_engine, p)

        ppExpr = exp
        result = VSConstants.S_OK
        Return result
    End Function

    Public Sub SetFrameInfo(ByVal dwFieldSpec As UInt32, ByRef frameInfo As FRAMEINFO)
        ' Starting from a new FRAMEINFO means m_dwValidFields begins at zero. Each requested flag
        ' fills its field and adds its bit, and every field not requested stays at its default.
        frameInfo = New FRAMEINFO()
        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_FUNCNAME) <> 0 Then
            frameInfo.m_bstrFuncName = FunctionName
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_FUNCNAME
        End If

        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_MODULE) <> 0 Then
            frameInfo.m_bstrModule = ConfigKeys.FrameInfoModule
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_MODULE
        End If

        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_LANGUAGE) <> 0 Then
            frameInfo.m_bstrLanguage = ConfigKeys.FrameInfoLanguage
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_LANGUAGE
        End If

        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_STACKRANGE) <> 0 Then
            frameInfo.m_addrMin = AddrMin
            frameInfo.m_addrMax = AddrMax
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_STACKRANGE
        End If

        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_FRAME) <> 0 Then
            frameInfo.m_pFrame = Me
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_FRAME
        End If

        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_DEBUGINFO) <> 0 Then
            ' Every frame reports that it has debug info and that its code is not stale, whatever
            ' was asked.
            frameInfo.m_fHasDebugInfo = 1
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_DEBUGINFO
        End If

        If (dwFieldSpec And enum_FRAMEINFO_FLAGS.FIF_STALECODE) <> 0 Then
            frameInfo.m_fStaleCode = 0
            frameInfo.m_dwValidFields = frameInfo.m_dwValidFields Or enum_FRAMEINFO_FLAGS.FIF_STALECODE
        End If

    End Sub

    'Create our internal document context object for this frame
    Friend Sub CreateDebugContext()
        ' When there is no full path, dosPath stays Nothing, but a document context is still
        ' created.
        Dim dosPath As String = Nothing
        If FullPathDocumentName IsNot Nothing Then

            Dim sRepStr As String = m_engine._DosPath
            ' _UnixPath is used as a case-insensitive regex pattern and the converted _DosPath as
            ' its replacement. For example, pattern "^/home/src" and replacement "C:/src" turn
            ' "/home/src/a/b.c" into "C:/src/a/b.c". The next line then makes that "C:\src\a\b.c",
            ' because the replacement was first put in the same slash form as the rest of the
            ' path.
            sRepStr = sRepStr.Replace(ConfigKeys.SourceFileSep, "/")
            Dim sPatternStr As String = m_engine._UnixPath
            dosPath = Regex.Replace(FullPathDocumentName, sPatternStr, sRepStr, RegexOptions.IgnoreCase)
            dosPath = dosPath.Replace("/"c, "\"c)
        End If
        _DebugContext = New DebugDocumentContext(FullPathDocumentName, dosPath, LineNumber, AddrMin)
    End Sub
End Class
