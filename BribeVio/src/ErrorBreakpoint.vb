' Error breakpoint that PendingBreakpoint can expose through EnumErrorBreakpoints; both getters
' return Nothing and E_NOTIMPL, so no resolution or pending breakpoint can be read from it.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Friend Class ErrorBreakpoint
  Implements IDebugErrorBreakpoint2

  Public Function GetBreakpointResolution(<Out> ByRef ppErrorResolution As IDebugErrorBreakpointResolution2) As Integer Implements IDebugErrorBreakpoint2.GetBreakpointResolution
    ppErrorResolution = Nothing
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function GetPendingBreakpoint(<Out> ByRef ppPendingBreakpoint As IDebugPendingBreakpoint2) As Integer Implements IDebugErrorBreakpoint2.GetPendingBreakpoint
    ppPendingBreakpoint = Nothing
    Return VSConstants.E_NOTIMPL
  End Function
End Class
