' Walks a fixed DEBUG_PROPERTY_INFO array with one cursor, _CurrentIndex, which starts at 0. Next
' copies and advances, Skip advances and clamps, and Reset rewinds. The end is the count given to
' the constructor, and Clone is not supported.
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop

Public Class EnumProperty
    Implements IEnumDebugPropertyInfo2
    Private _CurrentIndex As Integer
    ''' <summary>
    ''' Next reads the indexes below this value, so it must not exceed the array length.
    ''' ContainerProperty passes exactly that length.
    ''' </summary>
    Private _CountOfIndex As Integer
    Private Property _DebugPropertyInfo() As DEBUG_PROPERTY_INFO()
    Friend Sub New(ByVal properties As DEBUG_PROPERTY_INFO(), ByVal count As Integer)
        _DebugPropertyInfo = properties
        _CountOfIndex = count
    End Sub
    Public Function Clone(ByRef ppEnum As IEnumDebugPropertyInfo2) As Integer Implements IEnumDebugPropertyInfo2.Clone
        ppEnum = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetCount(ByRef pcelt As UInt32) As Integer Implements IEnumDebugPropertyInfo2.GetCount
        pcelt = _CountOfIndex
        Return VSConstants.S_OK
    End Function

    ''' <summary>
    ''' With 3 items and celt 2, the first call copies items 0 and 1 and returns S_OK. The second
    ''' call copies item 2, sets pceltFetched to 1 and returns S_FALSE. rgelt needs at least celt
    ''' slots.
    ''' </summary>
    Public Function [Next](ByVal celt As UInt32, ByVal rgelt() As DEBUG_PROPERTY_INFO, ByRef pceltFetched As UInt32) As Integer Implements IEnumDebugPropertyInfo2.Next
        Dim result As Integer = VSConstants.S_OK
        Dim countCopied As Integer = 0

        If _CountOfIndex = 0 Then
            Dim c As UInteger
            GetCount(c)
        End If

        While ((_CurrentIndex < _CountOfIndex) AndAlso (countCopied < celt))
            rgelt(countCopied) = _DebugPropertyInfo(_CurrentIndex)
            countCopied += 1
            _CurrentIndex += 1
        End While

        If countCopied < celt Then
            result = VSConstants.S_FALSE
        End If
        pceltFetched = countCopied
        Return result
    End Function

    Public Function Reset() As Integer Implements IEnumDebugPropertyInfo2.Reset
        _CurrentIndex = 0
        Return VSConstants.S_OK
    End Function

    Public Function Skip(ByVal celt As UInt32) As Integer Implements IEnumDebugPropertyInfo2.Skip
        Dim result As Integer = VSConstants.S_OK
        _CurrentIndex += CInt(celt)
        ' With count 3 and cursor 2, Skip(5) leaves the cursor at 3 and returns S_FALSE.
        If (_CurrentIndex > _CountOfIndex) Then
            _CurrentIndex = _CountOfIndex
            result = VSConstants.S_FALSE
        End If
        Return result
    End Function
End Class
