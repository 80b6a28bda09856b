' Describes where a bound breakpoint landed, for the IDE. It builds a code context at address 0
' that carries a document context for the remote file, the local file and the line. It reports
' that location, the owning process, or both, depending on the fields the caller asks for.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

Friend Class BreakpointResolution
  Implements IDebugBreakpointResolution2

  Private ReadOnly m_CodeContext As MemoryAddress
  Private ReadOnly m_DebugContext As DebugDocumentContext

  Private ReadOnly m_Process As DebugProcess

  Friend Sub New(process As DebugProcess, unixFileName As String, fileName As String, lineNumber As UInteger)
    ' The address is 0; the actual location is carried by the attached document context.
    m_CodeContext = New MemoryAddress(0UI)
    m_DebugContext = New DebugDocumentContext(unixFileName, fileName, lineNumber, 0UI)
    m_CodeContext.SetDebugContext(m_DebugContext)

    m_Process = process
  End Sub

  Public Function GetBreakpointType(pBPType() As enum_BP_TYPE) As Integer Implements IDebugBreakpointResolution2.GetBreakpointType
    pBPType(0) = enum_BP_TYPE.BPT_CODE
    Return VSConstants.S_OK
  End Function

  Public Function GetResolutionInfo(dwFields As enum_BPRESI_FIELDS, pBPResolutionInfo() As BP_RESOLUTION_INFO) As Integer Implements IDebugBreakpointResolution2.GetResolutionInfo
    ' Stays E_FAIL only when neither the location nor the program field was requested. Each
    ' requested bit that is filled is ORed into dwFields of the caller's first element.
    Dim hr As Integer = VSConstants.E_FAIL

    If (dwFields And enum_BPRESI_FIELDS.BPRESI_BPRESLOCATION) <> 0 Then
      Dim bpResolutionLocation As New BP_RESOLUTION_LOCATION()

      bpResolutionLocation.bpType = enum_BP_TYPE.BPT_CODE
      bpResolutionLocation.unionmember1 = Marshal.GetComInterfaceForObject(m_CodeContext, GetType(IDebugCodeContext2))
      pBPResolutionInfo(0).bpResLocation = bpResolutionLocation

      pBPResolutionInfo(0).dwFields = pBPResolutionInfo(0).dwFields Or enum_BPRESI_FIELDS.BPRESI_BPRESLOCATION
      hr = VSConstants.S_OK
    End If

    If (dwFields And enum_BPRESI_FIELDS.BPRESI_PROGRAM) <> 0 Then
      pBPResolutionInfo(0).pProgram = m_Process
      pBPResolutionInfo(0).dwFields = pBPResolutionInfo(0).dwFields Or enum_BPRESI_FIELDS.BPRESI_PROGRAM
      hr = VSConstants.S_OK
    End If

    Return hr
  End Function
End Class
