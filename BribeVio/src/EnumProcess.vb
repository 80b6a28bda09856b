' Enumerates a list of debug processes with a forward cursor. Next copies from the cursor and
' advances it, Skip moves it and clamps it to the end, Reset rewinds it, and Clone gives a new
' enumerator over the same list. Next returns S_OK only when it fills all celt entries.
Imports Microsoft.VisualStudio.Debugger.Interop

Public Class EnumProcess
  Implements IEnumDebugProcesses2

  Private _CurrentIndex As UInteger
  Private _ProcessList As New List(Of DebugProcess)

  Public Sub New(ByVal processList As List(Of DebugProcess))
    _ProcessList = processList
  End Sub

  ''' <summary>
  ''' Shares the source's list but not its cursor, so a clone starts at the first process.
  ''' </summary>
  Public Sub New(ByVal srcEnumProcess As EnumProcess)
    _ProcessList = srcEnumProcess._ProcessList
  End Sub

  Public Function [Next](ByVal celt As UInteger, ByVal rgelt() As IDebugProcess2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugProcesses2.Next
    pceltFetched = 0

    Dim i As UInteger = 0
    ' With 3 processes, the cursor at 1 and celt 5, two processes are copied, the cursor ends at
    ' 3, and S_FALSE is returned because fewer than celt were fetched.
    While i < celt AndAlso _CurrentIndex + i < _ProcessList.Count
      rgelt(i) = _ProcessList(CInt(_CurrentIndex + i))
      pceltFetched += 1UI
      i += 1UI
    End While
    _CurrentIndex += i

    Return If(i = celt, VSConstants.S_OK, VSConstants.S_FALSE)
  End Function

  ''' <summary>
  ''' Moving past Count leaves the cursor at the end and returns S_FALSE. Landing exactly on
  ''' Count is accepted. With 3 processes and the cursor at 2, Skip 2 stops at 3.
  ''' </summary>
  Public Function Skip(ByVal celt As UInteger) As Integer Implements IEnumDebugProcesses2.Skip
    Dim hr As Integer = VSConstants.S_OK
    _CurrentIndex += celt
    If _CurrentIndex > _ProcessList.Count Then
      _CurrentIndex = CUInt(_ProcessList.Count)
      hr = VSConstants.S_FALSE
    End If
    Return hr
  End Function

  Public Function Reset() As Integer Implements IEnumDebugProcesses2.Reset
    _CurrentIndex = 0
    Return VSConstants.S_OK
  End Function

  Public Function Clone(<System.Runtime.InteropServices.Out()> ByRef ppEnum As IEnumDebugProcesses2) As Integer Implements IEnumDebugProcesses2.Clone
    ppEnum = New EnumProcess(Me)

    Return VSConstants.S_OK
  End Function

  Public Function GetCount(<System.Runtime.InteropServices.Out()> ByRef pcelt As UInteger) As Integer Implements IEnumDebugProcesses2.GetCount
    pcelt = CUInt(_ProcessList.Count)

    Return VSConstants.S_OK
  End Function

End Class
