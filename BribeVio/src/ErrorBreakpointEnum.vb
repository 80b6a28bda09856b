Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

''' <summary>
''' Holds at most one error breakpoint. GetCount reports 0 or 1. Next and Skip return E_NOTIMPL, and
''' Reset only clears _CurrentIndex.
''' </summary>
Friend Class ErrorBreakpointEnum
  Implements IEnumDebugErrorBreakpoints2

  ''' <summary>
  ''' Reset puts this back to zero. Next and Skip do not read or move it.
  ''' </summary>
  Private _CurrentIndex As Integer
  ''' <summary>
  ''' This may be Nothing. GetCount then reports an empty enumeration.
  ''' </summary>
  Private _ErrorBreakpoint As ErrorBreakpoint

  Friend Sub New(errorBp As ErrorBreakpoint)
    _ErrorBreakpoint = errorBp
  End Sub

  Public Function Clone(<Out> ByRef ppEnum As IEnumDebugErrorBreakpoints2) As Integer Implements IEnumDebugErrorBreakpoints2.Clone
    ' The out parameter is cleared before E_NOTIMPL is returned, so the caller never receives an
    ' interface from this call.
    ppEnum = Nothing
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function GetCount(<Out> ByRef pcelt As UInteger) As Integer Implements IEnumDebugErrorBreakpoints2.GetCount
    ' The count starts at zero and becomes 1 only when a breakpoint was given to the constructor.
    pcelt = 0

    If _ErrorBreakpoint IsNot Nothing Then
      pcelt = 1
    End If

    Return VSConstants.S_OK
  End Function

  Public Function [Next](celt As UInteger, rgelt() As IDebugErrorBreakpoint2, ByRef pceltFetched As UInteger) As Integer Implements IEnumDebugErrorBreakpoints2.Next
    Return VSConstants.E_NOTIMPL
  End Function

  Public Function Reset() As Integer Implements IEnumDebugErrorBreakpoints2.Reset
    _CurrentIndex = 0
    Return VSConstants.S_OK
  End Function

  Public Function Skip(celt As UInteger) As Integer Implements IEnumDebugErrorBreakpoints2.Skip
    Return VSConstants.E_NOTIMPL
  End Function
End Class
