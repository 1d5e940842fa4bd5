Namespace Global.Brinofen.Services.BaseSystem.Queues
    ''' <summary>One reader a queue across servers: a token per queue in the database.</summary>
    Public Class QueueManagerService
        ''' <summary>True when the queue's token is free or already held by this machine and instance.</summary>
        Public Shared Function GetToken(ByVal queueName As String, ByVal machineName As String, ByVal instanceNo As Short) As Boolean
            Return ServicesDb.Query("qryRENVATECQueueToken_Get", Nothing, "@QueueName", queueName, "@MachineName", machineName, "@InstanceNo", instanceNo).Rows.Count > 0
        End Function

        Public Shared Sub ReleaseToken(ByVal queueName As String)
            ServicesDb.Query("qryRENVATECQueueToken_Release", Nothing, "@QueueName", queueName)
        End Sub
    End Class
End Namespace
