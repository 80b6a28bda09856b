' Supplies ports for a custom debug transport. The IDE gets ports either from AddPort with a named
' request, or from EnumPorts, which first creates a Port for each active target name that
' TargetsPool reports. All created ports stay in one list for the life of the supplier, and
' GetPort looks them up by Guid. The EnumPorts class below walks that same list forward once,
' since its Skip, Reset and Clone are not supported.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop
Imports GalveVio.CommunicationCenter

''' <summary>
''' This COM Guid must match the one GetPortSupplierId returns, so both identify the supplier the
''' same way.
''' </summary>
<ComVisible(True), Guid("217A0FA8-2304-4304-971F-EA18F157928F")>
Public Class PortSupplier
  Implements IDebugPortSupplier2
  Implements IDebugPortSupplierEx2
  Implements IDebugPortSupplierDescription2

  ''' <summary>
  ''' Reported to the IDE by GetPortSupplierName.
  ''' </summary>
  Public Const PortSupplierName As String = "DORRATEC4Linux"

  ''' <summary>
  ''' Set only through SetServer; nothing else in this class reads it.
  ''' </summary>
  Private _Server As IDebugCoreServer2

  Public Property Server() As IDebugCoreServer2
    Get
      Return _Server
    End Get
    Private Set(value As IDebugCoreServer2)
      _Server = value
    End Set
  End Property

  Private _Ports As New List(Of Port)

  Public Function AddPort(request As IDebugPortRequest2, <Out> ByRef debug_port As IDebugPort2) As Integer Implements IDebugPortSupplier2.AddPort
    Dim pName As String
    ' RequireOk is applied to the name lookup's result before a port is made. A new Port is
    ' appended even if one with that name already exists.
    Dim hr As Integer = request.GetPortName(pName)

    Utils.RequireOk(hr)

    Dim port As New Port(Me, pName)
    _Ports.Add(port)
    debug_port = port
    Return VSConstants.S_OK
  End Function

  Public Function CanAddPort() As Integer Implements IDebugPortSupplier2.CanAddPort
    Return VSConstants.S_OK
  End Function

  ''' <summary>
  ''' Each call adds a Port for each active target name that has none yet, so there is one port
  ''' per active target.
  ''' </summary>
  Public Function EnumPorts(<Out> ByRef ppEnum As IEnumDebugPorts2) As Integer Implements IDebugPortSupplier2.EnumPorts
    Dim activeTargets As List(Of String)
    Dim targetPool = TargetsPool.GetInstance()
    ' The active target names come from the instance TargetsPool.GetInstance returns; ports for
    ' targets that are no longer active stay in the list.
    targetPool.GetActiveTargets(activeTargets)

    For Each activeTarget In activeTargets
      If Not _Ports.Exists(Function(p) p.Name = activeTarget) Then
        _Ports.Add(New Port(Me, activeTarget))
      End If
    Next

    ' The enumerator gets the live list rather than a copy, so it sees ports added later.
    ppEnum = New EnumPorts(_Ports)

    Return VSConstants.S_OK
  End Function

  ''' <summary>
  ''' Returns S_FALSE and sets port to Nothing when no port has a matching Guid.
  ''' </summary>
  Public Function GetPort(ByRef guidPort As Guid, <Out> ByRef port As IDebugPort2) As Integer Implements IDebugPortSupplier2.GetPort
    For Each debugPort As Port In _Ports
      ' Compared by each Port's Guid; the first match wins.
      If debugPort.Guid = guidPort Then
        port = debugPort
        Return VSConstants.S_OK
      End If
    Next
    port = Nothing
    Return VSConstants.S_FALSE
  End Function

  Public Function GetPortSupplierId(<Out> ByRef portSupplierGuid As Guid) As Integer Implements IDebugPortSupplier2.GetPortSupplierId
    portSupplierGuid = New Guid("217A0FA8-2304-4304-971F-EA18F157928F")

    Return VSConstants.S_OK
  End Function

  Public Function GetPortSupplierName(<Out> ByRef name As String) As Integer Implements IDebugPortSupplier2.GetPortSupplierName
    name = PortSupplierName

    Return VSConstants.S_OK
  End Function

  Public Function RemovePort(pPort As IDebugPort2) As Integer Implements IDebugPortSupplier2.RemovePort
    ' Ports are never taken out of _Ports.
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function GetDescription(pdwFlags() As enum_PORT_SUPPLIER_DESCRIPTION_FLAGS, <Out> ByRef pbstrText As String) As Integer Implements IDebugPortSupplierDescription2.GetDescription
    ' No description flags are set, and the text is fixed.
    pdwFlags(0) = 0
    pbstrText = "VSBrige for Linux SSH"

    Return VSConstants.S_OK
  End Function

  Public Function SetServer(pServer As IDebugCoreServer2) As Integer Implements IDebugPortSupplierEx2.SetServer
    Me.Server = pServer
    Return VSConstants.S_OK
  End Function
End Class

''' <summary>
''' Single-pass port enumerator over the supplier's list: Next copies from the cursor and advances
''' it, and the cursor can't be moved back because Skip and Reset return E_NOTIMPL.
''' </summary>
Public Class EnumPorts
  Implements IEnumDebugPorts2

  Private _PortList As List(Of Port)

  Public Sub New(ports As List(Of Port))
    _PortList = ports
  End Sub

  Private _CurrentIndex As Integer

  Public Function [Next](celt As UInteger, rgelt() As IDebugPort2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugPorts2.Next
    pceltFetched = 0
    While pceltFetched < celt AndAlso _CurrentIndex < _PortList.Count
      rgelt(CInt(pceltFetched)) = _PortList(_CurrentIndex)
      pceltFetched += 1UI
      _CurrentIndex += 1
    End While

    ' S_OK only when all celt entries were filled; with 2 ports left and celt 3, two are written
    ' and S_FALSE is returned.
    Return If(pceltFetched = celt, VSConstants.S_OK, VSConstants.S_FALSE)
  End Function

  Public Function Skip(celt As UInteger) As Integer Implements IEnumDebugPorts2.Skip
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function Reset() As Integer Implements IEnumDebugPorts2.Reset
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function Clone(<Out> ByRef ppEnum As IEnumDebugPorts2) As Integer Implements IEnumDebugPorts2.Clone
    ppEnum = Nothing
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function GetCount(<Out> ByRef pcelt As UInteger) As Integer Implements IEnumDebugPorts2.GetCount
    ' Counts the whole list, not what remains after the cursor.
    pcelt = CUInt(_PortList.Count)
    Return VSConstants.S_OK
  End Function
End Class
