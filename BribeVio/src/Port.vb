Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Debugger.Interop
Imports GalveVio.CommunicationCenter
Imports System.Text.RegularExpressions

''' <summary>
''' A port is one target, named user@host: it lists the target's processes and knows the
''' programs the engine runs there.
''' </summary>
Public Class Port
    Implements IDebugPort2
    Implements IDebugPortNotify2

    ''' <summary>
    ''' Supplier that created this port; GetPortSupplier hands this same object back.
    ''' </summary>
    Private ReadOnly _supplier As PortSupplier
    Private ReadOnly _name As String
    ''' <summary>
    ''' Program nodes registered through IDebugPortNotify2. Only AddProgramNode and
    ''' RemoveProgramNode touch this list.
    ''' </summary>
    Private ReadOnly _nodes As New List(Of IDebugProgramNode2)

    Public Sub New(ByVal supplier As PortSupplier, ByVal name As String)
        _supplier = supplier
        _name = name
        ' The name is split at its first "@". For "t@h", at is 1, so User is "t" and Host is "h".
        ' With no "@", at is -1: Math.Max keeps the first Substring at length 0, so User is empty,
        ' and Substring(0) makes Host the whole name.
        Dim at As Integer = name.IndexOf("@"c)
        User = name.Substring(0, Math.Max(at, 0))
        Host = name.Substring(at + 1)
        ' A fresh Guid is made for each instance, so two ports built from the same name still
        ' report different port ids.
        Guid = System.Guid.NewGuid()
    End Sub

    Public ReadOnly Property Guid As Guid
    Friend ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Friend ReadOnly Property User As String
    Friend ReadOnly Property Host As String

    ''' <summary>The target's processes of the port's user, read through a pooled shell.</summary>
    Friend Function ListProcesses() As List(Of DebugProcess)
        Dim processes As New List(Of DebugProcess)
        Dim shell As IDorratecShell = TargetsPool.GetInstance().ObtainTarget(Host, User)
        If shell Is Nothing Then
            Return processes
        End If
        Dim response As String = Nothing
        BashShellUtill.SendCommand(shell, ConfigKeys.ProcessList & User, response)
        ' The shell is discarded right after the one command. Parsing only uses the response
        ' string it already returned.
        shell.Discard()
        ' The reply is split on LF only, so with CRLF output each line still ends in a CR when the
        ' pattern is applied.
        For Each line As String In response.Split(ControlChars.Lf)
            Dim match As Match = Regex.Match(line, ConfigKeys.ProcessLineRegEx)
            If match.Success Then
                Dim exec As String = match.Groups(2).Value.Split(" "c)(0)
                processes.Add(New DebugProcess(Me, UInteger.Parse(match.Groups(1).Value), exec, User, Host))
            End If
        Next
        Return processes
    End Function

    Public Function GetPortName(ByRef pbstrName As String) As Integer Implements IDebugPort2.GetPortName
        pbstrName = _name
        Return VSConstants.S_OK
    End Function

    Public Function GetPortId(ByRef pguidPort As Guid) As Integer Implements IDebugPort2.GetPortId
        pguidPort = Guid
        Return VSConstants.S_OK
    End Function

    Public Function GetPortRequest(ByRef ppRequest As IDebugPortRequest2) As Integer Implements IDebugPort2.GetPortRequest
        ' No port request is supported. Callers get a null request and E_NOTIMPL.
        ppRequest = Nothing
        Return VSConstants.E_NOTIMPL
    End Function

    Public Function GetPortSupplier(ByRef ppSupplier As IDebugPortSupplier2) As Integer Implements IDebugPort2.GetPortSupplier
        ppSupplier = _supplier
        Return VSConstants.S_OK
    End Function

    Public Function GetProcess(ByVal ProcessId As AD_PROCESS_ID, ByRef ppProcess As IDebugProcess2) As Integer Implements IDebugPort2.GetProcess
        ' Lists the processes again and matches _Pid against dwProcessId. Find gives Nothing when
        ' no process matches, and that becomes E_FAIL.
        ppProcess = ListProcesses().Find(Function(p) p._Pid = ProcessId.dwProcessId)
        Return If(ppProcess Is Nothing, VSConstants.E_FAIL, VSConstants.S_OK)
    End Function

    Public Function EnumProcesses(ByRef ppEnum As IEnumDebugProcesses2) As Integer Implements IDebugPort2.EnumProcesses
        ' The enumerator holds the list read at this moment; processes that start or end later are
        ' not reflected.
        ppEnum = New EnumProcess(ListProcesses())
        Return VSConstants.S_OK
    End Function

    Public Function AddProgramNode(ByVal pProgramNode As IDebugProgramNode2) As Integer Implements IDebugPortNotify2.AddProgramNode
        ' A node already in the list is not added again. Removing a node that is not there is a
        ' silent no-op. Both methods return S_OK either way.
        If Not _nodes.Contains(pProgramNode) Then
            _nodes.Add(pProgramNode)
        End If
        Return VSConstants.S_OK
    End Function

    Public Function RemoveProgramNode(ByVal pProgramNode As IDebugProgramNode2) As Integer Implements IDebugPortNotify2.RemoveProgramNode
        _nodes.Remove(pProgramNode)
        Return VSConstants.S_OK
    End Function
End Class
