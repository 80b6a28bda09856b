Imports Microsoft.VisualStudio

''' <summary>
''' Logging and HRESULT checks shared by the engine's classes.
''' </summary>
Friend NotInheritable Class Utils
    Private Shared ReadOnly _logger As NLog.Logger = NLog.LogManager.GetLogger("BribeVio")

    Friend Shared Sub Message(ByVal message As String, ByVal ParamArray args As Object())
        If args IsNot Nothing AndAlso args.Length > 0 Then
            message = String.Format(message, args)
        End If
        _logger.Debug(message)
    End Sub

    ''' <summary>Throws a ComponentException unless hr is S_OK.</summary>
    Friend Shared Sub RequireOk(ByVal hr As Integer)
        If hr <> VSConstants.S_OK Then
            Throw New ComponentException(hr)
        End If
    End Sub

    ''' <summary>Throws a ComponentException when hr is a failure code.</summary>
    Friend Shared Sub CheckOk(ByVal hr As Integer)
        If hr < 0 Then
            Throw New ComponentException(hr)
        End If
    End Sub

    ''' <summary>Logs an exception nobody expected and gives the HRESULT to return for it.</summary>
    Friend Shared Function UnexpectedException(ByVal ex As Exception) As Integer
        _logger.Error(ex, "Unexpected exception")
        Dim component As ComponentException = TryCast(ex, ComponentException)
        Return If(component IsNot Nothing, component.HResult, VSConstants.E_FAIL)
    End Function
End Class

Friend Module EngineIds
    Friend ReadOnly EngineId As New Guid(ConfigKeys.EngineId)
End Module
