' Describes one source line and its code address to the Visual Studio debugger through
' IDebugDocumentContext2. The constructor records the DOS path and a one-line text range, then
' builds a MemoryAddress that points back to this context, which EnumCodeContexts hands out as the
' matching code context. The range getters convert the stored lines to zero-based values, and
' comparison, seeking and document lookup return E_NOTIMPL.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Class DebugDocumentContext
    Implements IDebugDocumentContext2

    Private Const S_OK As Integer = 0
    ''' <summary>
    ''' E_FAIL and E_NOTIMPL are the standard COM HRESULTs 0x80004005 and 0x80004001, written as
    ''' signed Int32 values.
    ''' </summary>
    Private Const E_FAIL As Integer = -2147467259
    Private Const E_NOTIMPL As Integer = -2147467263

    Private _FileName As String
    Private _BegPosition As TEXT_POSITION
    Private _EndPosition As TEXT_POSITION
    Private _Title As String
    Private _memAddress As MemoryAddress

    ''' <summary>
    ''' Set only in the constructor, so the code context handed out by EnumCodeContexts stays the
    ''' one created with this document context.
    ''' </summary>
    Friend Property _MemoryAddress() As MemoryAddress
        Get
            Return _memAddress
        End Get
        Private Set(ByVal value As MemoryAddress)
            _memAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor function for setting the core values for the document
    ''' </summary>
    ''' <param name="unixFileName">Unix type file name</param>
    ''' <param name="dosFileName">Dos type file name</param>
    Friend Sub New(ByVal unixFileName As String, dosFileName As String, ByVal lineNumber As UInteger, ByVal address As UInteger)

        ' Without a Unix name the file name stays Nothing and both positions keep their zeroed
        ' defaults; the address is still recorded.
        If unixFileName IsNot Nothing Then
            ' GetName reports the DOS path, while the Unix name is kept only as _Title.
            _FileName = dosFileName
            _Title = unixFileName
            _BegPosition.dwLine = lineNumber
            _BegPosition.dwColumn = 0
            _EndPosition.dwLine = lineNumber + 1
            _EndPosition.dwColumn = 0
        End If

        _MemoryAddress = New MemoryAddress(address)
        ' Links the address back to this context, so each object refers to the other.
        _MemoryAddress.SetDebugContext(Me)
    End Sub

    Public Function Compare(ByVal cMode As enum_DOCCONTEXT_COMPARE, ByVal rgpDocContextSet() As IDebugDocumentContext2, ByVal dwDocContextSetLen As UInteger, ByRef pdwDocContext As UInteger) As Integer Implements IDebugDocumentContext2.Compare
        dwDocContextSetLen = 0
        pdwDocContext = 0
        Return E_NOTIMPL
    End Function

    Public Function EnumCodeContexts(ByRef ppEnumCodeCxts As IEnumDebugCodeContexts2) As Integer Implements IDebugDocumentContext2.EnumCodeContexts
        ppEnumCodeCxts = Nothing
        Try
            ' A one-element array, because each document context maps to exactly one code context.
            Dim codeContexts(0) As MemoryAddress
            codeContexts(0) = _MemoryAddress
            ppEnumCodeCxts = New EnumCodeContext(codeContexts)
            Return S_OK
        Catch ex As Exception
            'trace error
            Return Utils.UnexpectedException(ex)

        End Try
    End Function

    Public Function GetLanguageInfo(ByRef pbstrLanguage As String, ByRef pguidLanguage As System.Guid) As Integer Implements IDebugDocumentContext2.GetLanguageInfo
        pbstrLanguage = "C++"
        pguidLanguage = DebugGuids.CppLanguageGuid
        Return S_OK
    End Function

    Public Function GetDocument(ByRef ppDocument As IDebugDocument2) As Integer Implements IDebugDocumentContext2.GetDocument
        ppDocument = Nothing
        Return E_NOTIMPL
    End Function

    Public Function GetName(ByVal gnType As enum_GETNAME_TYPE, ByRef pbstrFileName As String) As Integer Implements IDebugDocumentContext2.GetName
        Dim hr = E_FAIL
        pbstrFileName = Nothing
        Select Case gnType
            ' Both name kinds return the DOS path, and every other kind fails with a Nothing name.
            Case enum_GETNAME_TYPE.GN_NAME, enum_GETNAME_TYPE.GN_FILENAME
                pbstrFileName = _FileName
                hr = S_OK
                Exit Select
            Case Else
                hr = E_FAIL
                Exit Select
        End Select
        Return hr
    End Function

    Public Function GetSourceRange(ByVal pBegPosition() As TEXT_POSITION, ByVal pEndPosition() As TEXT_POSITION) As Integer Implements IDebugDocumentContext2.GetSourceRange

        'Suppose to be base0 line numbers
        pBegPosition(0).dwColumn = _BegPosition.dwColumn
        pBegPosition(0).dwLine = _BegPosition.dwLine - 1
        pEndPosition(0).dwColumn = _EndPosition.dwColumn
        pEndPosition(0).dwLine = _EndPosition.dwLine - 1
        Return S_OK
    End Function

    Public Function GetStatementRange(ByVal pBegPosition() As TEXT_POSITION, ByVal pEndPosition() As TEXT_POSITION) As Integer Implements IDebugDocumentContext2.GetStatementRange

        ' The statement range is the same single line as the source range.
        pBegPosition(0).dwColumn = _BegPosition.dwColumn
        pBegPosition(0).dwLine = _BegPosition.dwLine - 1
        pEndPosition(0).dwColumn = _EndPosition.dwColumn
        pEndPosition(0).dwLine = _EndPosition.dwLine - 1
        Return S_OK

    End Function

    Public Function Seek(ByVal nCount As Integer, ByRef ppDocContext As IDebugDocumentContext2) As Integer Implements IDebugDocumentContext2.Seek
        ppDocContext = Nothing
        Return E_NOTIMPL
    End Function

End Class
