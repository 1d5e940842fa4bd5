Imports System.Messaging
Imports Brinofen.Services
Imports Brinofen.Services.BaseSystem.Queues
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Polling
    Public Class Polling
        ''' <summary>
        ''' Keeps a POS summary: its rows replace the totals that store and POS sent for that day
        ''' (tbPolledSummary). priority is not used. False, and the error logged, on failure.
        ''' </summary>
        Public Shared Function Process(ByVal msg As MxPolledData_Summary_Message, ByVal priority As MessagePriority) As Boolean
            Try
                Dim day = msg.PolledDate.Date
                ServicesDb.Query("qryRENVATECPolledSummary_Clear", Nothing, "@EntityID", CInt(msg.EntityId), "@PollPOSID", msg.POSTypeId, "@SummaryDate", day)
                For Each row As DataRow In msg.GetTransaction().Tables(0).Rows
                    ServicesDb.Query("qryRENVATECPolledSummary_Insert", Nothing, "@EntityID", CInt(msg.EntityId), "@PollPOSID", msg.POSTypeId, "@SummaryDate", day,
                        "@RecordType", row("RecordType"), "@RecordSubType", RENVATEC.POS.POSProcessing.Value(row, "RecordSubType"),
                        "@PollItem", RENVATEC.POS.POSProcessing.Value(row, "PLUCode"), "@Quantity", RENVATEC.POS.POSProcessing.Value(row, "PollCount"),
                        "@Amount", RENVATEC.POS.POSProcessing.Value(row, "PollAmount"))
                Next
                Return True
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.Polling, "Summary of store {0} not processed: {1}", msg.EntityId, ex)
                Return False
            End Try
        End Function
    End Class
End Namespace
