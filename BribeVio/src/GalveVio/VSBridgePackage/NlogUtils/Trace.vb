' Forwards each trace message to NLog, logging it at Error level.
Imports BribeVio
Imports NLog

Namespace Global.GalveVio.VSBridgePackage.NlogUtils
    Public Class Trace
        Public Shared Sub WriteLine(ByVal message As String)
            LogManager.GetCurrentClassLogger().Error(message)
        End Sub
    End Class
End Namespace
