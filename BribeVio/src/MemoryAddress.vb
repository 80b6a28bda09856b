Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop

''' <summary>
''' A place in the program's memory: a code context, with the document context of its source
''' line when it has one.
''' </summary>
Public Class MemoryAddress
    Implements IDebugCodeContext2

    ''' <summary>
    ''' Addresses are 32-bit, and a new instance has no document context until SetDebugContext is
    ''' called, so GetDocumentContext reports S_FALSE for it until then.
    ''' </summary>
    Friend Sub New(ByVal address As UInteger)
        Me.Address = address
    End Sub

    Friend ReadOnly Property Address As UInteger
    Friend ReadOnly Property DocumentContext As IDebugDocumentContext2

    ''' <summary>
    ''' Writes the backing field directly because DocumentContext is read-only from outside;
    ''' GetDocumentContext later hands back whatever was stored here.
    ''' </summary>
    Friend Sub SetDebugContext(ByVal context As IDebugDocumentContext2)
        _DocumentContext = context
    End Sub

    Public Function GetName(ByRef pbstrName As String) As Integer Implements IDebugCodeContext2.GetName, IDebugMemoryContext2.GetName
        ' Formats as eight lowercase hex digits with leading zeros, so address 6699 gives
        ' "0x00001a2b"; GetInfo uses the same form.
        pbstrName = "0x" & Address.ToString("x8")
        Return VSConstants.S_OK
    End Function

    Public Function GetInfo(ByVal dwFields As enum_CONTEXT_INFO_FIELDS, ByVal pinfo() As CONTEXT_INFO) As Integer Implements IDebugCodeContext2.GetInfo, IDebugMemoryContext2.GetInfo
        ' Clears the flags first so that only the fields actually filled below are reported;
        ' CIF_ADDRESS is the only one ever supplied, and pinfo must hold at least one element.
        pinfo(0).dwFields = 0
        If (dwFields And enum_CONTEXT_INFO_FIELDS.CIF_ADDRESS) <> 0 Then
            pinfo(0).bstrAddress = "0x" & Address.ToString("x8")
            pinfo(0).dwFields = pinfo(0).dwFields Or enum_CONTEXT_INFO_FIELDS.CIF_ADDRESS
        End If
        Return VSConstants.S_OK
    End Function

    Public Function Add(ByVal dwCount As ULong, ByRef ppMemCxt As IDebugMemoryContext2) As Integer Implements IDebugCodeContext2.Add, IDebugMemoryContext2.Add
        ' The sum is masked to 32 bits, so the address wraps: &HFFFFFFF0 plus &H20 gives &H10. The
        ' new context carries no document context.
        ppMemCxt = New MemoryAddress(CUInt((Address + dwCount) And UInteger.MaxValue))
        Return VSConstants.S_OK
    End Function

    Public Function Subtract(ByVal dwCount As ULong, ByRef ppMemCxt As IDebugMemoryContext2) As Integer Implements IDebugCodeContext2.Subtract, IDebugMemoryContext2.Subtract
        ' Subtracting as Long can go negative, and the mask keeps the low 32 bits of the
        ' two's-complement value, so &H10 minus &H20 gives -16, which becomes &HFFFFFFF0.
        ppMemCxt = New MemoryAddress(CUInt((Address - CLng(dwCount)) And UInteger.MaxValue))
        Return VSConstants.S_OK
    End Function

    ''' <summary>Gives the index of the first context that stands to this one as the mode asks.</summary>
    Public Function Compare(ByVal compareMode As enum_CONTEXT_COMPARE, ByVal rgpMemoryContextSet() As IDebugMemoryContext2, ByVal dwMemoryContextSetLen As UInteger, ByRef pdwMemoryContext As UInteger) As Integer Implements IDebugCodeContext2.Compare, IDebugMemoryContext2.Compare
        ' Entries that are not MemoryAddress are skipped, and the first match wins. For example,
        ' with this address at &H100 and CONTEXT_LESS_THAN against &H80 and &H200, the result is
        ' index 1. Any mode not listed matches the first MemoryAddress found.
        For i As Integer = 0 To CInt(dwMemoryContextSetLen) - 1
            Dim other As MemoryAddress = TryCast(rgpMemoryContextSet(i), MemoryAddress)
            If other Is Nothing Then
                Continue For
            End If
            Dim found As Boolean
            Select Case compareMode
                Case enum_CONTEXT_COMPARE.CONTEXT_EQUAL : found = Address = other.Address
                Case enum_CONTEXT_COMPARE.CONTEXT_LESS_THAN : found = Address < other.Address
                Case enum_CONTEXT_COMPARE.CONTEXT_GREATER_THAN : found = Address > other.Address
                Case enum_CONTEXT_COMPARE.CONTEXT_LESS_THAN_OR_EQUAL : found = Address <= other.Address
                Case enum_CONTEXT_COMPARE.CONTEXT_GREATER_THAN_OR_EQUAL : found = Address >= other.Address
                Case Else : found = True
            End Select
            If found Then
                pdwMemoryContext = CUInt(i)
                Return VSConstants.S_OK
            End If
        Next
        ' Index 0 is also a valid match, so callers must tell "none found" apart by the S_FALSE
        ' result rather than by the index.
        pdwMemoryContext = 0
        Return VSConstants.S_FALSE
    End Function

    Public Function GetDocumentContext(ByRef ppSrcCxt As IDebugDocumentContext2) As Integer Implements IDebugCodeContext2.GetDocumentContext
        ppSrcCxt = DocumentContext
        Return If(DocumentContext Is Nothing, VSConstants.S_FALSE, VSConstants.S_OK)
    End Function

    Public Function GetLanguageInfo(ByRef pbstrLanguage As String, ByRef pguidLanguage As Guid) As Integer Implements IDebugCodeContext2.GetLanguageInfo
        ' The language is reported by the configured name paired with the C++ language GUID.
        pbstrLanguage = ConfigKeys.DORRATECLanguageName
        pguidLanguage = DebugGuids.CppLanguageGuid
        Return VSConstants.S_OK
    End Function
End Class

''' <summary>
''' The program's memory, read through the debugger back end.
''' </summary>
Public Class MemoryBytes
    Implements IDebugMemoryBytes2

    ''' <summary>
    ''' The process whose engine's back end performs every read.
    ''' </summary>
    Private ReadOnly _process As DebugProcess

    Public Sub New(ByVal process As DebugProcess)
        _process = process
    End Sub

    Public Function ReadAt(ByVal pStartContext As IDebugMemoryContext2, ByVal dwCount As UInteger, ByVal rgbMemory() As Byte, ByRef pdwRead As UInteger, ByRef pdwUnreadable As UInteger) As Integer Implements IDebugMemoryBytes2.ReadAt
        ' The start context must be a MemoryAddress; any other implementation raises
        ' InvalidCastException here.
        Dim start As MemoryAddress = CType(pStartContext, MemoryAddress)
        ' The back end fills pdwRead and pdwUnreadable through the ByRef arguments, and its
        ' Boolean result alone decides between S_OK and E_FAIL.
        If _process.Engine._Debugger.ReadMemory(start.Address, dwCount, rgbMemory, pdwRead, pdwUnreadable) Then
            Return VSConstants.S_OK
        End If
        Return VSConstants.E_FAIL
    End Function

    Public Function WriteAt(ByVal pStartContext As IDebugMemoryContext2, ByVal dwCount As UInteger, ByVal rgbMemory() As Byte) As Integer Implements IDebugMemoryBytes2.WriteAt
        ' Memory is read-only through this object.
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetSize(ByRef pqwSize As ULong) As Integer Implements IDebugMemoryBytes2.GetSize
        ' Reports the whole 32-bit address space, 4294967295 bytes, matching the 32-bit addresses
        ' of MemoryAddress.
        pqwSize = UInteger.MaxValue
        Return VSConstants.S_OK
    End Function
End Class

''' <summary>
''' The program's instructions from a code context on, disassembled by the debugger back end.
''' </summary>
Public Class DisassemblyStream
    Implements IDebugDisassemblyStream2

    Private ReadOnly _engine As BribeVio
    ''' <summary>
    ''' The stream position as a raw address. It is set by the constructor and by Seek, and it is
    ''' read by Read and GetCurrentLocation.
    ''' </summary>
    Private _current As UInteger

    Public Sub New(ByVal start As MemoryAddress, ByVal engine As BribeVio)
        _engine = engine
        _current = start.Address
    End Sub

    Public Function Read(ByVal dwInstructions As UInteger, ByVal dwFields As enum_DISASSEMBLY_STREAM_FIELDS, ByRef pdwInstructionsRead As UInteger, ByVal prgDisassembly() As DisassemblyData) As Integer Implements IDebugDisassemblyStream2.Read
        If Not _engine._Debugger.Disassemble(_current, dwInstructions, prgDisassembly, pdwInstructionsRead) Then
            Return VSConstants.E_FAIL
        End If
        ' Getting fewer instructions than asked is not an error. If 10 are asked for and the back
        ' end returns 7, the result is S_FALSE.
        Return If(pdwInstructionsRead = dwInstructions, VSConstants.S_OK, VSConstants.S_FALSE)
    End Function

    Public Function Seek(ByVal dwSeekStart As enum_SEEK_START, ByVal pCodeContext As IDebugCodeContext2, ByVal uCodeLocationId As ULong, ByVal iInstructions As Long) As Integer Implements IDebugDisassemblyStream2.Seek
        ' Only the start position is taken from the arguments; other seek start kinds leave the
        ' position unchanged.
        If dwSeekStart = enum_SEEK_START.SEEK_START_CODECONTEXT Then
            _current = CType(pCodeContext, MemoryAddress).Address
        ElseIf dwSeekStart = enum_SEEK_START.SEEK_START_CODELOCID Then
            ' CUInt raises OverflowException for an identifier above UInteger.MaxValue.
            _current = CUInt(uCodeLocationId)
        End If
        Return VSConstants.S_OK
    End Function

    Public Function GetCodeLocationId(ByVal pCodeContext As IDebugCodeContext2, ByRef puCodeLocationId As ULong) As Integer Implements IDebugDisassemblyStream2.GetCodeLocationId
        ' A code location identifier is simply the address, which lets GetCodeContext turn it
        ' straight back into a context.
        puCodeLocationId = CType(pCodeContext, MemoryAddress).Address
        Return VSConstants.S_OK
    End Function

    Public Function GetCodeContext(ByVal uCodeLocationId As ULong, ByRef ppCodeContext As IDebugCodeContext2) As Integer Implements IDebugDisassemblyStream2.GetCodeContext
        ' The context built here has no document context, so GetDocumentContext on it returns
        ' S_FALSE.
        ppCodeContext = New MemoryAddress(CUInt(uCodeLocationId))
        Return VSConstants.S_OK
    End Function

    Public Function GetCurrentLocation(ByRef puCodeLocationId As ULong) As Integer Implements IDebugDisassemblyStream2.GetCurrentLocation
        puCodeLocationId = _current
        Return VSConstants.S_OK
    End Function

    Public Function GetDocument(ByVal bstrDocumentUrl As String, ByRef ppDocument As IDebugDocument2) As Integer Implements IDebugDisassemblyStream2.GetDocument
        ppDocument = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetScope(ByVal pdwScope() As enum_DISASSEMBLY_STREAM_SCOPE) As Integer Implements IDebugDisassemblyStream2.GetScope
        ' The scope is always reported as a single function, whatever the position.
        pdwScope(0) = enum_DISASSEMBLY_STREAM_SCOPE.DSS_FUNCTION
        Return VSConstants.S_OK
    End Function

    Public Function GetSize(ByRef pnSize As ULong) As Integer Implements IDebugDisassemblyStream2.GetSize
        ' No size is known for the stream, so zero is returned together with E_NOTIMPL.
        pnSize = 0
        Return VSConstants.E_NOTIMPL
    End Function
End Class
