Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Debugger.Interop

''' <summary>
''' Implementation of the evaluation of an expression in the VSBridge Debugger
''' </summary>
Class DebugExpression
    Implements IDebugExpression2

    Private Const S_OK As Integer = 0
    ''' <summary>
    ''' These are the standard HRESULTs E_FAIL and E_NOTIMPL written as signed integers.
    ''' </summary>
    Private Const E_FAIL As Integer = -2147467259
    Private Const E_NOTIMPL As Integer = -2147467263

    Private _debugProperty As VariableContainerProperty
    Private _engine As BribeVio
#Region "Constructor and destructor"
    Friend Sub New(ByVal engine As BribeVio, ByVal debugProperty As VariableContainerProperty)
        _engine = engine
        _debugProperty = debugProperty

    End Sub
#End Region

#Region "Implementation of interface function IDebugExpression2"
    ''' <summary>
    ''' Asynchronous evaluation function
    ''' </summary>
    ''' <remarks>Not supported</remarks>
    Function EvaluateAsync(ByVal dwFlags As enum_EVALFLAGS, ByVal pExprCallback As IDebugEventCallback2) As Integer Implements IDebugExpression2.EvaluateAsync
        ' Only synchronous evaluation is offered.
        Return E_NOTIMPL
    End Function
    ''' <summary>
    ''' Aborting evaluation
    ''' </summary>
    ''' <remarks>Not supported</remarks>
    Function Abort() As Integer Implements IDebugExpression2.Abort
        Return E_NOTIMPL
    End Function
    ''' <summary>
    ''' This function will give the updated value for the variable and will force the debugger 
    ''' to refresh the variable
    ''' </summary>
    ''' <returns>ppResult contains the updated value of the variable</returns>
    Function EvaluateSync(ByVal dwFlags As enum_EVALFLAGS, ByVal dwTimeout As UInteger, ByVal pExprCallback As IDebugEventCallback2, ByRef ppResult As IDebugProperty2) As Integer Implements IDebugExpression2.EvaluateSync
        Dim hrResult As Integer = E_FAIL

        ' Cleared first so every failed path returns Nothing with E_FAIL.
        ppResult = Nothing

        ' The expression sent for re-evaluation is the variable's full name, such as "b.x" for an
        ' expanded member.
        Dim expression As String = _debugProperty._VariableInformation.FullName

        Dim newName As String
        Dim newValue As String
        Dim newType As String
        Dim numOfChildren As Integer
        Dim errorCode As String
        ' EvaluateExpression gives the name, value and type in this order.
        If _engine._Debugger.EvaluateExpression(_debugProperty._ThreadNum, _debugProperty._FrameNum, expression, newName, newValue, _
                                                 newType, numOfChildren, errorCode) Then

            ' On success the existing property is updated in place and returned itself, so holders
            ' of it see the new value, type and child count.
            _debugProperty._VariableInformation.FullName = newName
            _debugProperty._VariableInformation.Value = newValue
            _debugProperty._VariableInformation.Type = newType
            _debugProperty._NumOfChildren = numOfChildren
            ppResult = _debugProperty
            hrResult = S_OK
        End If


        Return hrResult
    End Function

#End Region

End Class
