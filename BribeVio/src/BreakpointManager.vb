' Tracks breakpoints for one engine: pending ones created from the IDE's requests, and bound ones
' that the debugger has accepted under a number. TryBind turns a Windows source path into the
' remote path, asks the debugger to create the breakpoint, and records the result in two
' dictionaries that map number to bound breakpoint and back. BoundBreakpoint relies on
' TryGetNumber for every forwarded call. DeleteBoundBreakpoint removes both entries together so
' the two maps stay in step.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Friend Class BreakpointManager
  Private Property _Engine As BribeVio

  Private _PendingBpList As New List(Of PendingBreakpoint)
  Private _UnixBreakpointNumberToPendingBP As New Dictionary(Of Integer, PendingBreakpoint)

  Private _UnixBreakpointNumberToBoundBP As New Dictionary(Of Integer, BoundBreakpoint)
  Private _BoundBPToUnixBreakpointNumber As New Dictionary(Of BoundBreakpoint, Integer)

  Friend Sub New(engine As BribeVio)
    _Engine = engine
  End Sub

  Friend Sub CreatePending(bpRequest As IDebugBreakpointRequest2, <Out> ByRef pendingBp As PendingBreakpoint)
    Dim bp As New PendingBreakpoint(Me, bpRequest)

    _PendingBpList.Add(bp)
    pendingBp = bp
  End Sub

  Friend Function TryBind(pendingBp As PendingBreakpoint, fileName As String, lineNumber As UInteger, condition As String, passCount As UInteger, <Out> ByRef boundBreakpoint As BoundBreakpoint) As Boolean
    Dim bindSuccess As Boolean = False

    boundBreakpoint = Nothing

    Dim dosPath As String = _Engine._DosPath
    dosPath = dosPath.Replace("\", "/")

    Dim unixPath As String = _Engine._UnixPath

    fileName = fileName.Replace("\", "/")
    ' Backslashes become slashes in both the file name and the local root before matching, and the
    ' escaped root is then replaced case-insensitively. With local root C:\proj and remote root
    ' /home/dev/proj, "c:\proj\src\a.c" becomes "/home/dev/proj/src/a.c". A file outside the root
    ' keeps its slash-converted Windows path.
    Dim unixFileName = System.Text.RegularExpressions.Regex.Replace(fileName, System.Text.RegularExpressions.Regex.Escape(dosPath), unixPath, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    Dim unixBreakpointNumber As Integer

    ' The debugger call is skipped for an empty path. Only on success are both maps filled and the
    ' IDE notified through the engine callback.
    If unixFileName.Length > 0 AndAlso
       _Engine._Debugger.CreateBreakpoint(unixFileName, lineNumber, condition, passCount, unixBreakpointNumber) Then
      boundBreakpoint = New BoundBreakpoint(_Engine, pendingBp, New BreakpointResolution(_Engine.Process, unixFileName, fileName, lineNumber))
      ' Dictionary.Add throws if the number or the object is already mapped.
      _UnixBreakpointNumberToBoundBP.Add(unixBreakpointNumber, boundBreakpoint)
      _BoundBPToUnixBreakpointNumber.Add(boundBreakpoint, unixBreakpointNumber)

      _Engine.EngineCallback.Breakpoint(boundBreakpoint)

      bindSuccess = True
    End If

    Return bindSuccess
  End Function

  Friend Sub DeleteBoundBreakpoint(boundBreakpoint As BoundBreakpoint)
    Dim unixBreakpointNumber As Integer
    ' Objects that are not mapped are ignored, so a repeat delete makes no debugger call.
    If TryGetNumber(boundBreakpoint, unixBreakpointNumber) Then
      _Engine._Debugger.DeleteBreakpoint(unixBreakpointNumber)
      _BoundBPToUnixBreakpointNumber.Remove(boundBreakpoint)
      _UnixBreakpointNumberToBoundBP.Remove(unixBreakpointNumber)
    End If
  End Sub

  Friend Sub RemovePendingBreakpoint(pendingBreakpoint As PendingBreakpoint)
    _PendingBpList.Remove(pendingBreakpoint)
  End Sub

  Friend Function TryGetBound(bpNumber As Integer, <Out> ByRef boundBp As BoundBreakpoint) As Boolean
    Return _UnixBreakpointNumberToBoundBP.TryGetValue(bpNumber, boundBp)
  End Function

  Friend Function TryGetNumber(boundBp As BoundBreakpoint, <Out> ByRef bpNum As Integer) As Boolean
    Return _BoundBPToUnixBreakpointNumber.TryGetValue(boundBp, bpNum)
  End Function
End Class
