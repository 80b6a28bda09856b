' Walks a list of bound breakpoints with a single forward cursor, in the shape COM enumerators
' expect. Next copies from the cursor and advances it, Skip only advances it, and Reset returns it
' to the start. GetCount always reports the whole list size, wherever the cursor is.
' PendingBreakpoint builds one of these over its single bound breakpoint.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Friend Class BoundBreakpointEnum
  Implements IEnumDebugBoundBreakpoints2

  Private _BoundBreakpoints As List(Of BoundBreakpoint)
  Private _CurrentIndex As UInteger

  Friend Sub New(boundBreakpoints As List(Of BoundBreakpoint))
    ' The list is held, not copied, so later changes to it show through this enumerator.
    _BoundBreakpoints = boundBreakpoints
    _CurrentIndex = 0
  End Sub

  ''' <summary>
  ''' Single-breakpoint form; the enumerator then owns a one-element list.
  ''' </summary>
  Friend Sub New(boundBreakpoint As BoundBreakpoint)
    _BoundBreakpoints = New List(Of BoundBreakpoint)
    _BoundBreakpoints.Add(boundBreakpoint)
    _CurrentIndex = 0
  End Sub

  Public Function Clone(<Out> ByRef ppEnum As IEnumDebugBoundBreakpoints2) As Integer Implements IEnumDebugBoundBreakpoints2.Clone
    ' Cloning is not supported: callers get no enumerator and E_NOTIMPL.
    ppEnum = Nothing
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function GetCount(<Out> ByRef pcelt As UInteger) As Integer Implements IEnumDebugBoundBreakpoints2.GetCount
    pcelt = CUInt(_BoundBreakpoints.Count)

    Return VSConstants.S_OK
  End Function

  ''' <summary>
  ''' Copies up to celt items from the cursor onward, and rgelt must hold celt entries. If fewer
  ''' remain it returns S_FALSE: with one item left and celt 3, pceltFetched is 1.
  ''' </summary>
  Public Function [Next](celt As UInteger, rgelt() As IDebugBoundBreakpoint2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugBoundBreakpoints2.Next
    Dim hr As Integer = VSConstants.S_OK

    Dim num As Integer = 0
    While _CurrentIndex < _BoundBreakpoints.Count AndAlso num < celt
      rgelt(num) = _BoundBreakpoints(CInt(_CurrentIndex))
      num += 1
      _CurrentIndex += 1UI
    End While

    If num < celt Then
      hr = VSConstants.S_FALSE
    End If
    pceltFetched = CUInt(num)

    Return hr
  End Function

  Public Function Reset() As Integer Implements IEnumDebugBoundBreakpoints2.Reset
    _CurrentIndex = 0
    Return VSConstants.S_OK
  End Function

  Public Function Skip(celt As UInteger) As Integer Implements IEnumDebugBoundBreakpoints2.Skip
    ' The cursor is not capped at Count; past the end, Next fetches nothing and returns S_FALSE
    ' until Reset.
    _CurrentIndex += celt

    Return VSConstants.S_OK
  End Function
End Class
