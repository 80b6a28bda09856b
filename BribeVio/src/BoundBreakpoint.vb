' Represents one breakpoint that the remote debugger has created and numbered. Every operation
' except the two getters and GetState first asks the engine's BreakpointManager for this object's
' debugger number with TryGetNumber, then forwards the request to the engine's debugger under that
' number. Once Delete has run, the manager no longer maps this object, so the forwarding methods
' return E_FAIL from then on. The enabled and deleted flags are kept locally and are what GetState
' reports.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Friend Class BoundBreakpoint
  Implements IDebugBoundBreakpoint2

  Friend _PendingBreakpoint As PendingBreakpoint
  Private _BreakpointResolution As BreakpointResolution
  Private _Engine As BribeVio
  Private _Enabled As Boolean
  Private _Deleted As Boolean

  ''' <summary>
  ''' Starts enabled and not deleted, so GetState reports BPS_ENABLED until Enable or Delete changes
  ''' it.
  ''' </summary>
  Friend Sub New(engine As BribeVio, pendingBreakpoint As PendingBreakpoint, breakpointResolution As BreakpointResolution)
    _Engine = engine
    _PendingBreakpoint = pendingBreakpoint
    _BreakpointResolution = breakpointResolution
    _Enabled = True
    _Deleted = False
  End Sub

  Public Function Delete() As Integer Implements IDebugBoundBreakpoint2.Delete
    ' _Deleted is set before the manager call, so a second Delete does nothing and returns S_OK.
    If Not _Deleted Then
      _Deleted = True
      _Engine._BreakpointManager.DeleteBoundBreakpoint(Me)
    End If

    Return VSConstants.S_OK
  End Function

  Public Function Enable(fEnable As Integer) As Integer Implements IDebugBoundBreakpoint2.Enable
    ' Only a real change of state succeeds. Enabling an enabled breakpoint, disabling a disabled
    ' one, or a breakpoint with no debugger number all return E_FAIL. Any nonzero fEnable means
    ' enable.
    Dim hr As Integer = VSConstants.E_FAIL

    Dim doEnable As Boolean = fEnable <> 0

    ' The local flag turns true only after the number was found and the debugger call was made.
    If doEnable AndAlso
       Not _Enabled Then
      Dim unixBreakpointNumber As Integer
      If _Engine._BreakpointManager.TryGetNumber(Me, unixBreakpointNumber) Then
        _Engine._Debugger.EnableBreakpoint(unixBreakpointNumber)
        _Enabled = True
        hr = VSConstants.S_OK
      End If
    Else
      Dim unixBreakpointNumber As Integer
      ' Reached both for a disable request and for an enable request on an already enabled
      ' breakpoint; the Not doEnable test keeps the second case from disabling it.
      If Not doEnable AndAlso
         _Enabled AndAlso
         _Engine._BreakpointManager.TryGetNumber(Me, unixBreakpointNumber) Then
        _Engine._Debugger.DisableBreakpoint(unixBreakpointNumber)
        _Enabled = False
        hr = VSConstants.S_OK
      End If
    End If

    Return hr
  End Function

  Public Function GetBreakpointResolution(<Out> ByRef ppBPResolution As IDebugBreakpointResolution2) As Integer Implements IDebugBoundBreakpoint2.GetBreakpointResolution
    ppBPResolution = _BreakpointResolution
    Return VSConstants.S_OK
  End Function

  Public Function GetHitCount(<Out> ByRef pdwHitCount As UInteger) As Integer Implements IDebugBoundBreakpoint2.GetHitCount
    Dim hr As Integer = VSConstants.E_FAIL
    ' Zeroed first so the caller reads 0 when the number lookup fails and E_FAIL is returned.
    pdwHitCount = 0

    Dim unixBreakpointNumber As Integer
    If _Engine._BreakpointManager.TryGetNumber(Me, unixBreakpointNumber) Then
      _Engine._Debugger.GetHitCount(unixBreakpointNumber, pdwHitCount)
      hr = VSConstants.S_OK
    End If

    Return hr
  End Function

  Public Function GetPendingBreakpoint(<Out> ByRef ppPendingBreakpoint As IDebugPendingBreakpoint2) As Integer Implements IDebugBoundBreakpoint2.GetPendingBreakpoint
    ppPendingBreakpoint = _PendingBreakpoint
    Return VSConstants.S_OK
  End Function

  Public Function GetState(pState() As enum_BP_STATE) As Integer Implements IDebugBoundBreakpoint2.GetState
    pState(0) = 0

    ' The deleted flag takes priority because Delete leaves _Enabled unchanged: a deleted
    ' breakpoint that was enabled reports BPS_DELETED.
    If _Deleted Then
      pState(0) = enum_BP_STATE.BPS_DELETED
    ElseIf _Enabled Then
      pState(0) = enum_BP_STATE.BPS_ENABLED
    ElseIf Not _Enabled Then
      pState(0) = enum_BP_STATE.BPS_DISABLED
    End If

    Return VSConstants.S_OK
  End Function

  Public Function SetCondition(bpCondition As BP_CONDITION) As Integer Implements IDebugBoundBreakpoint2.SetCondition
    Dim hr As Integer = VSConstants.E_FAIL

    Dim unixBpNumber As Integer
    If _Engine._BreakpointManager.TryGetNumber(Me, unixBpNumber) Then
      ' The condition is passed to the debugger as given; this object keeps no copy of it.
      _Engine._Debugger.SetCondition(unixBpNumber, bpCondition)

      hr = VSConstants.S_OK
    End If
    Return hr
  End Function

  Public Function SetHitCount(dwHitCount As UInteger) As Integer Implements IDebugBoundBreakpoint2.SetHitCount
    Dim hr As Integer = VSConstants.E_FAIL

    Dim unixBreakpointNumber As Integer
    If _Engine._BreakpointManager.TryGetNumber(Me, unixBreakpointNumber) Then
      ' The hit count is stored only on the debugger side, which is also where GetHitCount reads
      ' it back from.
      _Engine._Debugger.SetHitCount(unixBreakpointNumber, dwHitCount)
      hr = VSConstants.S_OK
    End If
    Return hr
  End Function

  Public Function SetPassCount(bpPassCount As BP_PASSCOUNT) As Integer Implements IDebugBoundBreakpoint2.SetPassCount
    Dim hr As Integer = VSConstants.E_FAIL

    Dim unixBreakpointNumber As Integer
    If _Engine._BreakpointManager.TryGetNumber(Me, unixBreakpointNumber) Then
      _Engine._Debugger.SetPassCount(unixBreakpointNumber, bpPassCount)
      hr = VSConstants.S_OK
    End If
    Return hr
  End Function
End Class
