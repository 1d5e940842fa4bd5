Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>Transfers of stock between stores (tbTransactionTransfer).</summary>
    Public Class TransactionTransferService
        ''' <summary>The transfers awaiting the other store: sent, or requested and not yet sent.</summary>
        Public Shared Function GetAllOpenTransfers() As TransactionTransferList
            ' Both statuses travel as one comma-separated string, which GetTransferByStatus hands
            ' to the query unchanged.
            Return GetTransferByStatus("Sent,Requested")
        End Function

        ''' <summary>The transfers of the status (or of any of a comma-separated list).</summary>
        Public Shared Function GetTransferByStatus(ByVal status As String) As TransactionTransferList
            Dim list As New TransactionTransferList
            ' One TransactionTransfer is added per returned row, in the order the query gives
            ' them.
            For Each row As DataRow In ServicesDb.Query("qryRENVATECTransactionTransfer_ListByStatus", Nothing, "@Statuses", status).Rows
                ' A null TransferDate falls back to CreateDate, so TransferDate always holds a
                ' date. A null NotifyDate becomes Date.MinValue, which UpdateTransactionTransfer
                ' turns back into Nothing. Store names go through Convert.ToString, so null names
                ' become empty strings.
                list.Add(New TransactionTransfer With {.TransactionTransferID = CLng(row("TransactionTransferID")), .TransferFromEntityID = CLng(row("TransferFromEntityID")),
                    .TransferToEntityID = CLng(row("TransferToEntityID")), .TransferStatus = CStr(row("TransferStatus")),
                    .TransferDate = If(IsDBNull(row("TransferDate")), CDate(row("CreateDate")), CDate(row("TransferDate"))), .CreateDate = CDate(row("CreateDate")),
                    .NotifyDate = If(IsDBNull(row("NotifyDate")), Date.MinValue, CDate(row("NotifyDate"))),
                    .FromStote = Convert.ToString(row("FromStore")), .ToStore = Convert.ToString(row("ToStore"))})
            Next
            Return list
        End Function

        ''' <summary>Saves the transfer's status and notify date.</summary>
        Public Shared Sub UpdateTransactionTransfer(ByVal transfer As TransactionTransfer, ByVal transaction As SqlTransaction)
            ' Date.MinValue marks "no notify date" and is sent as Nothing instead of a date. CObj
            ' gives both If branches the Object type so a real date can be passed.
            ServicesDb.Execute("qryRENVATECTransactionTransfer_Update", transaction, "@TransactionTransferID", transfer.TransactionTransferID,
                            "@TransferStatus", transfer.TransferStatus, "@NotifyDate", If(transfer.NotifyDate = Date.MinValue, Nothing, CObj(transfer.NotifyDate)))
        End Sub

        Public Shared Sub DeleteTransfer(ByVal transferID As Long, ByVal transaction As SqlTransaction)
            ' Runs inside the caller's transaction, so the delete commits or rolls back with the
            ' rest of that transaction's work.
            ServicesDb.Execute("qryRENVATECTransactionTransfer_Delete", transaction, "@TransactionTransferID", transferID)
        End Sub
    End Class

    Public Class GeneralTransactionService
        ''' <summary>Cancels a requested (not yet sent) transfer; the number of transfers cancelled.</summary>
        Public Shared Function Transfer_Cancel(ByVal transferID As Long, ByVal userName As String, ByVal localTime As Date, ByVal transaction As SqlTransaction) As Integer
            ' Reuses the completion procedure with "Requested" as the from-status and "Cancelled"
            ' as the to-status, stamped with localTime and userName, and EntityID fixed at 0. The
            ' count comes from the first cell of the first result row.
            Return CInt(ServicesDb.Query("qryRENVATECTransactionTransfer_Complete", transaction, "@TransactionTransferID", transferID, "@EntityID", 0,
                                      "@FromStatuses", "Requested", "@ToStatus", "Cancelled", "@CompletedDate", localTime, "@CompletedBy", userName).Rows(0)(0))
        End Function
    End Class

    Public Class AuditLogService
        ''' <summary>One row of the audit log (tbAuditLog) by the user; source is what it concerns (e.g. the store).</summary>
        Public Shared Sub Insert(ByVal auditDate As Date, ByVal category As String, ByVal title As String, ByVal message As String, ByVal value1 As Integer,
                                 ByVal value2 As Integer, ByVal user As MxProfile, ByVal source As String)
            ' Logs user.FullName as the user name, so user must not be Nothing, and a fixed
            ' application name. It runs outside any transaction.
            ServicesDb.Execute("qryRENVATECAuditLog_Insert", Nothing, "@AuditDate", auditDate, "@Category", category, "@Title", title, "@Message", message,
                            "@Value1", value1, "@Value2", value2, "@Source", source, "@UserName", user.FullName, "@Application", "Server Manager")
        End Sub
    End Class
End Namespace
