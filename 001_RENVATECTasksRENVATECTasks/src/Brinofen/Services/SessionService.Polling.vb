Namespace Global.Brinofen.Services
    Partial Public Class SessionService
        ''' <summary>The queue number the store's service sends on; 0 when it has none.</summary>
        Public Shared Function GetMessageQueueNumber(ByVal entityID As Integer, ByVal serviceType As String) As Integer
            Return CInt(If(ServicesDb.Scalar("qryRENVATECSession_GetMessageQueueNumber", Nothing, "@EntityID", entityID, "@ServiceType", serviceType), 0))
        End Function
    End Class
End Namespace
