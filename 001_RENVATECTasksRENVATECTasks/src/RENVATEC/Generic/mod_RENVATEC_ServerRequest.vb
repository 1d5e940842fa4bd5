Namespace Global.RENVATEC.Generic
    ''' <summary>The requests the web site leaves for the Server Manager (tbServerRequest).</summary>
    Public Module mod_RENVATEC_ServerRequest
        Public Enum ServerRequest_Status
            Pending = 0
            Complete = 1
            Failed = 2
        End Enum

        ''' <summary>The pending requests in the order they came, as table "tbServerRequest".</summary>
        Public Function RENVATECServerRequest_GetRequests(ByRef ds As DataSet) As Boolean
            Dim sError As String = ""
            Return RENVATECGeneric_ListAll("Execute qryRENVATECServerRequest_ListByServerRequest " & CInt(ServerRequest_Status.Pending), "tbServerRequest", ds, sError)
        End Function

        Public Sub RENVATECServerRequest_UpdateStatus(ByVal sServerRequestID As String, ByVal status As ServerRequest_Status)
            Brinofen.Services.ServicesDb.Execute("qryRENVATECServerRequest_UpdateStatus", Nothing, "@ServerRequestID", CInt(sServerRequestID), "@Status", CInt(status))
        End Sub
    End Module
End Namespace
