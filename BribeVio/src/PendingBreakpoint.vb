' Holds one breakpoint request from the IDE until it is bound. The constructor reads the full
' request info and the location type once. CanBind checks them, and Bind converts the file-line
' position into a one-based line and asks the BreakpointManager to bind it, keeping the single
' resulting BoundBreakpoint. Condition, pass count and delete requests are forwarded to that bound
' breakpoint when there is one. Enable and Virtualize only change the locally kept state record
' that GetState returns.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Friend Class PendingBreakpoint
  Implements IDebugPendingBreakpoint2

  Private m_BPManager As BreakpointManager
  Private m_Request As IDebugBreakpointRequest2
  Private m_LocationType As enum_BP_LOCATION_TYPE

  Friend Property _BPManager As BreakpointManager
    Get
      Return m_BPManager
    End Get
    Private Set(value As BreakpointManager)
      m_BPManager = value
    End Set
  End Property

  Friend Property _Request As IDebugBreakpointRequest2
    Get
      Return m_Request
    End Get
    Private Set(value As IDebugBreakpointRequest2)
      m_Request = value
    End Set
  End Property

  Friend Property _LocationType As enum_BP_LOCATION_TYPE
    Get
      Return m_LocationType
    End Get
    Private Set(value As enum_BP_LOCATION_TYPE)
      m_LocationType = value
    End Set
  End Property

  Friend Property _ErrorBreakpoint As ErrorBreakpoint

  Private Property _BoundBreakpoint As BoundBreakpoint

  ''' <summary>
  ''' Starts as an all-default record: state 0 and no flags until Enable, Delete or Virtualize set
  ''' them.
  ''' </summary>
  Private _PendingBreakpointState As PENDING_BP_STATE_INFO = Nothing

  ''' <summary>
  ''' Snapshot taken in the constructor; Bind and CanBind read only this copy.
  ''' </summary>
  Private ReadOnly _BreakpointRequestInfo As BP_REQUEST_INFO


  Friend Sub New(bpManager As BreakpointManager, request As IDebugBreakpointRequest2)
    _BPManager = bpManager
    _Request = request

    Dim bpRequestInfo(0) As BP_REQUEST_INFO
    Utils.RequireOk(_Request.GetRequestInfo(enum_BPREQI_FIELDS.BPREQI_ALLFIELDS, bpRequestInfo))
    _BreakpointRequestInfo = bpRequestInfo(0)

    ' The location type read here is the one CanBind tests, while Bind tests the type stored
    ' inside the request info.
    Dim locationType(0) As enum_BP_LOCATION_TYPE
    Utils.RequireOk(_Request.GetLocationType(locationType))
    _LocationType = locationType(0)
  End Sub

  ''' <summary>
  ''' Only file-line code locations are handled. Any other location returns E_FAIL
  ''' and leaves the breakpoint unbound.
  ''' </summary>
  Public Function Bind() As Integer Implements IDebugPendingBreakpoint2.Bind
    Dim hr As Integer = VSConstants.E_FAIL

    ' The location field must be present and must describe a file and line; only then does
    ' unionmember2 hold the document position.
    If ((_BreakpointRequestInfo.dwFields And enum_BPREQI_FIELDS.BPREQI_BPLOCATION) <> 0 AndAlso
        _BreakpointRequestInfo.bpLocation.bpLocationType = enum_BP_LOCATION_TYPE.BPLT_CODE_FILE_LINE) Then
      Dim docPosition As IDebugDocumentPosition2 = DirectCast(Marshal.GetObjectForIUnknown(_BreakpointRequestInfo.bpLocation.unionmember2), IDebugDocumentPosition2)

      Dim fileName As String
      Utils.CheckOk(docPosition.GetFileName(fileName))

      ' Get the location in the document that the breakpoint is in.
      Dim startPosition() As TEXT_POSITION = New TEXT_POSITION(0) {}
      Dim endPosition() As TEXT_POSITION = New TEXT_POSITION(0) {}
      Utils.CheckOk(docPosition.GetRange(startPosition, endPosition))

      Dim boundBreakpoint As BoundBreakpoint
      If _BPManager.TryBind(Me, fileName, startPosition(0).dwLine + 1UI,
                            _BreakpointRequestInfo.bpCondition.bstrCondition,
                            _BreakpointRequestInfo.bpPassCount.dwPassCount,
                            boundBreakpoint) Then
        ' Kept so Delete, EnumBoundBreakpoints, SetCondition and SetPassCount can reach the bound
        ' breakpoint; a failed bind leaves it unchanged.
        _BoundBreakpoint = boundBreakpoint
        hr = VSConstants.S_OK
      End If
    End If

    Return hr
  End Function

  Public Function CanBind(<Out> ByRef ppErrorEnum As IEnumDebugErrorBreakpoints2) As Integer Implements IDebugPendingBreakpoint2.CanBind
    Dim hr As Integer = VSConstants.E_FAIL

    ppErrorEnum = Nothing

    ' Both the request's location type and the presence of the location field must hold; no error
    ' enumerator is ever produced.
    If (_LocationType = enum_BP_LOCATION_TYPE.BPLT_CODE_FILE_LINE AndAlso
        (_BreakpointRequestInfo.dwFields And enum_BPREQI_FIELDS.BPREQI_BPLOCATION) <> 0) Then
      hr = VSConstants.S_OK
    End If
    Return hr
  End Function

  Public Function Delete() As Integer Implements IDebugPendingBreakpoint2.Delete
    ' Marked deleted first, which also makes later Virtualize calls leave the flags alone.
    _PendingBreakpointState.state = enum_PENDING_BP_STATE.PBPS_DELETED

    ' A bound breakpoint is removed through its own Delete, which goes through the manager to the
    ' debugger; an unbound one is only dropped from the manager's pending list.
    If _BoundBreakpoint IsNot Nothing Then
      _BoundBreakpoint.Delete()
    Else
      ' This breakpoint was unbound
      _BPManager.RemovePendingBreakpoint(Me)
    End If

    Return VSConstants.S_OK
  End Function

  Public Function Enable(fEnable As Integer) As Integer Implements IDebugPendingBreakpoint2.Enable
    ' Only exactly 1 enables; 0 or any other value records disabled. Neither the bound breakpoint
    ' nor the debugger is called here.
    If fEnable = 1 Then
      _PendingBreakpointState.state = enum_PENDING_BP_STATE.PBPS_ENABLED
    Else
      _PendingBreakpointState.state = enum_PENDING_BP_STATE.PBPS_DISABLED
    End If

    Return VSConstants.S_OK
  End Function

  Public Function EnumBoundBreakpoints(<Out> ByRef ppEnum As IEnumDebugBoundBreakpoints2) As Integer Implements IDebugPendingBreakpoint2.EnumBoundBreakpoints
    Dim hr As Integer = VSConstants.E_FAIL

    ppEnum = Nothing

    ' Returns E_FAIL while unbound; once bound, the enumerator always holds just that one
    ' breakpoint.
    If _BoundBreakpoint IsNot Nothing Then
      Dim boundBreakpoints As New List(Of BoundBreakpoint)
      boundBreakpoints.Add(_BoundBreakpoint)

      ppEnum = New BoundBreakpointEnum(boundBreakpoints)

      hr = VSConstants.S_OK
    End If

    Return hr
  End Function

  ''' <summary>
  ''' Returns S_OK even when there is no error breakpoint, leaving ppEnum as Nothing. bpErrorType is
  ''' not used.
  ''' </summary>
  Public Function EnumErrorBreakpoints(bpErrorType As enum_BP_ERROR_TYPE, <Out> ByRef ppEnum As IEnumDebugErrorBreakpoints2) As Integer Implements IDebugPendingBreakpoint2.EnumErrorBreakpoints
    Dim hr As Integer = VSConstants.S_OK

    ppEnum = Nothing

    If _ErrorBreakpoint IsNot Nothing Then
      ppEnum = New ErrorBreakpointEnum(_ErrorBreakpoint)
      hr = VSConstants.S_OK
    End If

    Return hr
  End Function

  Public Function GetBreakpointRequest(<Out> ByRef ppBPRequest As IDebugBreakpointRequest2) As Integer Implements IDebugPendingBreakpoint2.GetBreakpointRequest
    ppBPRequest = _Request
    Return VSConstants.S_OK
  End Function

  ''' <summary>
  ''' The state is copied into the caller's first element. A null or empty array is skipped and
  ''' still returns S_OK.
  ''' </summary>
  Public Function GetState(pState() As PENDING_BP_STATE_INFO) As Integer Implements IDebugPendingBreakpoint2.GetState
    Dim bpSte(0) As PENDING_BP_STATE_INFO
    bpSte(0) = _PendingBreakpointState

    If pState IsNot Nothing AndAlso pState.Length > 0 Then
      pState(0) = bpSte(0)
    End If

    Return VSConstants.S_OK
  End Function

  Public Function SetCondition(bpCondition As BP_CONDITION) As Integer Implements IDebugPendingBreakpoint2.SetCondition
    Dim hr As Integer = VSConstants.E_FAIL

    ' Without a bound breakpoint, a message is shown and E_FAIL is returned; nothing is stored for
    ' a later bind.
    If _BoundBreakpoint IsNot Nothing Then
      hr = _BoundBreakpoint.SetCondition(bpCondition)
    Else
      Utils.Message("Try to set condition on unbounded break point")
    End If
    Return hr
  End Function

  Public Function SetPassCount(bpPassCount As BP_PASSCOUNT) As Integer Implements IDebugPendingBreakpoint2.SetPassCount
    Dim hr As Integer = VSConstants.E_FAIL

    ' Same rule as SetCondition: the pass count is forwarded only when bound.
    If _BoundBreakpoint IsNot Nothing Then
      hr = _BoundBreakpoint.SetPassCount(bpPassCount)
    Else
      Utils.Message("Try to set condition on unbounded break point")
    End If
    Return hr
  End Function

  Public Function Virtualize(fVirtualize As Integer) As Integer Implements IDebugPendingBreakpoint2.Virtualize
    ' A deleted breakpoint keeps its flags unchanged.
    If _PendingBreakpointState.state <> enum_PENDING_BP_STATE.PBPS_DELETED Then
      If fVirtualize <> 0 Then
        [Set](_PendingBreakpointState.Flags, enum_PENDING_BP_STATE_FLAGS.PBPSF_VIRTUALIZED)
      Else
        UnSet(_PendingBreakpointState.Flags, enum_PENDING_BP_STATE_FLAGS.PBPSF_VIRTUALIZED)
      End If
    End If

    Return VSConstants.S_OK
  End Function

  ''' <summary>
  ''' Bitwise helpers on a flags word: with target 4 and flag 1, Set gives 5 and UnSet then gives 4
  ''' again; other bits are untouched.
  ''' </summary>
  Private Sub [Set](ByRef target As UInteger, flag As UInteger)
    target = target Or flag
  End Sub

  Private Sub UnSet(ByRef target As UInteger, flag As UInteger)
    target = target And (Not flag)
  End Sub

  Friend Sub OnBoundBreakpointDelete(boundBreakpoint As BoundBreakpoint)
  End Sub
End Class
