Imports System.Messaging
Imports Brinofen.Services
Imports Brinofen.Services.BaseSystem.Queues
Imports RENVATEC.Utilities

Namespace Global.RENVATEC.POS
    ''' <summary>Keeps what the polling queue task takes off the queue: POS transactions and inventory sales.</summary>
    Public Class POSProcessing
        ''' <summary>
        ''' Writes the rows of a POS transaction (ds.Tables(0)) to the polled data, as message
        ''' uniqueMessageId; rows of that message already written are left as they are. priority is
        ''' not used. False, and the error logged, when a row cannot be written.
        ''' </summary>
        Public Shared Function ProcessPOSTransaction(ByVal entityId As Long, ByVal posTypeId As Integer, ByVal ds As DataSet, ByVal priority As MessagePriority, ByVal uniqueMessageId As String) As Boolean
            Try
                Dim rows = ds.Tables(0).Rows
                For i = 0 To rows.Count - 1
                    Dim row = rows(i)
                    ServicesDb.Query("qryRENVATECPolledData_Insert", Nothing, "@EntityID", CInt(entityId), "@PollPOSID", posTypeId, "@MessageID", uniqueMessageId,
                        "@RowNo", i, "@RecordType", Value(row, "RecordType"), "@RecordSubType", Value(row, "RecordSubType"), "@TransactionID", Value(row, "TransactionId"),
                        "@RegisterID", Value(row, "RegisterId"), "@ClerkID", Value(row, "ClerkId"), "@CustomerID", Value(row, "CustomerID"),
                        "@TransactionDate", Date.Parse(CStr(row("PollDate"))), "@PollItem", Value(row, "PLUCode"), "@PLUCodeID", Value(row, "PLUCodeId"),
                        "@Quantity", Value(row, "PollCount"), "@Amount", Value(row, "PollAmount"), "@SequenceNo", Value(row, "SequenceNo"), "@Flag", Value(row, "Flag"))
                Next
                Return True
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.Polling, "POS transaction {0} not processed: {1}", uniqueMessageId, ex)
                Return False
            End Try
        End Function

        ''' <summary>Writes the item rows ("I") of the message to the inventory sales.</summary>
        Public Shared Function GetFromInventorySalesQueue(ByVal msg As MxPolledData_Inventory_Message) As Boolean
            Try
                For Each row As DataRow In msg.GetTransaction().Tables(0).Rows
                    If CStr(row("RecordType")) = "I" Then
                        ServicesDb.Query("qryRENVATECInventorySales_Insert", Nothing, "@EntityID", CInt(msg.EntityId), "@PollPOSID", msg.POSTypeId,
                            "@TransactionDate", Date.Parse(CStr(row("PollDate"))), "@PLUCode", Value(row, "PLUCode"), "@Quantity", Value(row, "PollCount"), "@Amount", Value(row, "PollAmount"))
                    End If
                Next
                Return True
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.Polling, "Inventory sales of store {0} not processed: {1}", msg.EntityId, ex)
                Return False
            End Try
        End Function

        ''' <summary>The row's value of a column it may lack; Nothing for none or NULL.</summary>
        Friend Shared Function Value(ByVal row As DataRow, ByVal column As String) As Object
            Return If(row.Table.Columns.Contains(column) AndAlso Not row.IsNull(column), row(column), Nothing)
        End Function
    End Class

    Public Class RENVATECAttendance
        ''' <summary>Keeps a clerk's attendance record from the POS (tbAttendance).</summary>
        Public Shared Function ProcessAttendanceData(ByVal posTypeId As Integer, ByVal transactionId As Long, ByVal entityId As Long, ByVal attendanceType As String,
                                                     ByVal clerkId As Integer, ByVal clerkName As String, ByVal polledDate As Date, ByVal payRate As Decimal,
                                                     ByVal posJobCode As String, ByVal externalReference As String, ByVal punchAction As String,
                                                     ByVal punchHours As Decimal, ByVal msg As mxPolledData_TA_Message) As Boolean
            ServicesDb.Query("qryRENVATECAttendance_Insert", Nothing, "@EntityID", CInt(entityId), "@PollPOSID", posTypeId, "@TransactionID", transactionId,
                "@AttendanceType", attendanceType, "@ClerkID", clerkId, "@ClerkName", clerkName, "@PolledDate", polledDate, "@PayRate", payRate,
                "@POSJobCode", posJobCode, "@ExternalReference", externalReference, "@PunchAction", punchAction, "@PunchHours", punchHours)
            Return True
        End Function
    End Class
End Namespace
