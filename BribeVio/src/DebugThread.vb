' Presents one target thread to the Visual Studio debugger through IDebugThread2. Each instance
' carries two numbers. ID is the system thread id, used for the default name, GetThreadId and
' TPF_ID. ThreadNumber is the key under which DebugProcess stores the thread, and EnumFrameInfo
' passes it on to EnumStackFrames together with the owning process. The location property reaches
' the debugger through Process.Engine, so that chain must be set before it is requested.
Imports Microsoft.VisualStudio.Debugger.Interop
Imports Microsoft.VisualStudio

Public Class DebugThread : Implements IDebugThread2
    Private _name As String
    Private _process As DebugProcess
    ''' <summary>
    ''' System thread id; DebugProcess.RemoveThread matches threads on this value.
    ''' </summary>
    Private _id As UInteger
    ''' <summary>
    ''' Key in the owning process's thread dictionary; OnBreak and GetThread look threads up by it.
    ''' </summary>
    Private _threadNumber As Integer

#Region "Properties"

    Public Property Process() As DebugProcess
        Get
            Return _process
        End Get
        Set(ByVal value As DebugProcess)
            _process = value
        End Set
    End Property
    Public Property ID() As UInteger
        Get
            Return _id
        End Get
        Set(ByVal value As UInteger)
            _id = value
        End Set
    End Property
    Public Property ThreadNumber() As Integer
        Get
            Return _threadNumber
        End Get
        Set(ByVal value As Integer)
            _threadNumber = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' ID is assigned before the name is built, so the default name is ConfigKeys.ThreadPrefix
    ''' followed by this id; e.g. id 1 gives the prefix followed by "1". SetThreadName can replace
    ''' it later.
    ''' </summary>
    Public Sub New(ByVal process As DebugProcess, ByVal id As UInteger, ByVal threadNum As Integer)
        Me.Process = process
        Me.ID = id
        _name = ConfigKeys.ThreadPrefix + Me.ID.ToString()
        Me.ThreadNumber = threadNum
    End Sub
#End Region

#Region "IDebugThread2 interface"
    Public Function EnumFrameInfo(ByVal dwFieldSpec As enum_FRAMEINFO_FLAGS, ByVal nRadix As UInteger, ByRef ppEnum As Microsoft.VisualStudio.Debugger.Interop.IEnumDebugFrameInfo2) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.EnumFrameInfo
        ' dwFieldSpec and nRadix are not used; frames are enumerated by thread number, not by
        ' system id.
        ppEnum = New EnumStackFrames(Process, Me.ThreadNumber)
        Return VSConstants.S_OK
    End Function

    Public Function GetName(ByRef pbstrName As String) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.GetName
        pbstrName = _name
        Return VSConstants.S_OK
    End Function

    Public Function SetThreadName(ByVal pszName As String) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.SetThreadName
        ' Replaces the name returned by GetName and TPF_NAME; the id is unchanged.
        _name = pszName
        Return VSConstants.S_OK
    End Function

    Public Function GetProgram(ByRef ppProgram As Microsoft.VisualStudio.Debugger.Interop.IDebugProgram2) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.GetProgram
        ppProgram = Process
        Return VSConstants.S_OK
    End Function

    Public Function CanSetNextStatement(ByVal pStackFrame As Microsoft.VisualStudio.Debugger.Interop.IDebugStackFrame2, ByVal pCodeContext As Microsoft.VisualStudio.Debugger.Interop.IDebugCodeContext2) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.CanSetNextStatement
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function SetNextStatement(ByVal pStackFrame As Microsoft.VisualStudio.Debugger.Interop.IDebugStackFrame2, ByVal pCodeContext As Microsoft.VisualStudio.Debugger.Interop.IDebugCodeContext2) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.SetNextStatement
        Return VSConstants.E_NOTIMPL

    End Function

    Public Function GetThreadId(ByRef pdwThreadId As UInteger) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.GetThreadId
        pdwThreadId = Me.ID
        Return VSConstants.S_OK
    End Function

    Public Function Suspend(ByRef pdwSuspendCount As UInteger) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.Suspend
        pdwSuspendCount = 0
        Return VSConstants.E_NOTIMPL

    End Function

    Public Function [Resume](ByRef pdwSuspendCount As UInteger) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.[Resume]
        pdwSuspendCount = 0
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetThreadProperties(ByVal dwFields As enum_THREADPROPERTY_FIELDS, ByVal ptp() As Microsoft.VisualStudio.Debugger.Interop.THREADPROPERTIES) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.GetThreadProperties
        Try
            ' Values are gathered in a fresh structure and copied to ptp(0) only at the end. A
            ' ComponentException therefore leaves the caller's entry untouched and returns its
            ' HResult, while any other exception propagates.
            Dim props As New THREADPROPERTIES()

            If (dwFields And enum_THREADPROPERTY_FIELDS.TPF_ID) <> 0 Then
                props.dwThreadId = Me.ID
                props.dwFields = props.dwFields Or enum_THREADPROPERTY_FIELDS.TPF_ID
            End If

            If (dwFields And enum_THREADPROPERTY_FIELDS.TPF_SUSPENDCOUNT) <> 0 Then
                ' The flag is set, but dwSuspendCount keeps the structure default of 0.
                props.dwFields = props.dwFields Or enum_THREADPROPERTY_FIELDS.TPF_SUSPENDCOUNT
            End If

            If (dwFields And enum_THREADPROPERTY_FIELDS.TPF_STATE) <> 0 Then
                ' Always reported as running, whatever the target is doing.
                props.dwThreadState = enum_THREADSTATE.THREADSTATE_RUNNING
                props.dwFields = props.dwFields Or enum_THREADPROPERTY_FIELDS.TPF_STATE
            End If

            If (dwFields And enum_THREADPROPERTY_FIELDS.TPF_PRIORITY) <> 0 Then
                props.bstrPriority = ConfigKeys.NORMAL_PRIORITY
                props.dwFields = props.dwFields Or enum_THREADPROPERTY_FIELDS.TPF_PRIORITY
            End If

            If (dwFields And enum_THREADPROPERTY_FIELDS.TPF_NAME) <> 0 Then
                props.bstrName = _name
                props.dwFields = props.dwFields Or enum_THREADPROPERTY_FIELDS.TPF_NAME
            End If

            If (dwFields And enum_THREADPROPERTY_FIELDS.TPF_LOCATION) <> 0 Then
                Dim frame As DebugStackFrame
                ' Index 0 is the top frame, whose function name serves as the location. This needs
                ' Process.Engine to be assigned. A thread without a readable frame has no location.
                If Process.Engine._Debugger.GetStackFrame(Me, 0, frame) Then
                    props.bstrLocation = frame.FunctionName
                    props.dwFields = props.dwFields Or enum_THREADPROPERTY_FIELDS.TPF_LOCATION
                End If
            End If

            ptp(0) = props
            Return VSConstants.S_OK
        Catch ex As ComponentException
            Return ex.HResult
        End Try

    End Function

    Public Function GetLogicalThread(ByVal pStackFrame As Microsoft.VisualStudio.Debugger.Interop.IDebugStackFrame2, ByRef ppLogicalThread As Microsoft.VisualStudio.Debugger.Interop.IDebugLogicalThread2) As Integer Implements Microsoft.VisualStudio.Debugger.Interop.IDebugThread2.GetLogicalThread
        ppLogicalThread = Nothing
        Return VSConstants.E_NOTIMPL
    End Function
#End Region

End Class
