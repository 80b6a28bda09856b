' COM-visible program provider whose methods all return E_NOTIMPL, so it supplies no process data,
' program nodes, event watching or locale handling, and GetProviderProgramNode sets its out
' parameter to Nothing so callers never read an unset value.
Imports Microsoft.VisualStudio.Debugger.Interop
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid is the COM identity this class is registered under; changing it breaks any registration
''' that refers to it.
''' </summary>
<ComVisible(True), Guid("35D32A94-1340-4da2-B3A4-71D66B03B5C4")>
Public Class DORRATECProgramProvider
  Implements IDebugProgramProvider2

  Public Function GetProviderProcessData(Flags As enum_PROVIDER_FLAGS, pPort As IDebugDefaultPort2, ProcessId As AD_PROCESS_ID, EngineFilter As CONST_GUID_ARRAY, pProcess() As PROVIDER_PROCESS_DATA) As Integer Implements IDebugProgramProvider2.GetProviderProcessData
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function GetProviderProgramNode(Flags As enum_PROVIDER_FLAGS, pPort As IDebugDefaultPort2, ProcessId As AD_PROCESS_ID, ByRef guidEngine As Guid, programId As ULong, <Out()> ByRef ppProgramNode As IDebugProgramNode2) As Integer Implements IDebugProgramProvider2.GetProviderProgramNode
    ppProgramNode = Nothing
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function WatchForProviderEvents(Flags As enum_PROVIDER_FLAGS, pPort As IDebugDefaultPort2, ProcessId As AD_PROCESS_ID, EngineFilter As CONST_GUID_ARRAY, ByRef guidLaunchingEngine As Guid, pEventCallback As IDebugPortNotify2) As Integer Implements IDebugProgramProvider2.WatchForProviderEvents
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function SetLocale(wLangID As UShort) As Integer Implements IDebugProgramProvider2.SetLocale
    Return VSConstants.E_NOTIMPL
  End Function
End Class
