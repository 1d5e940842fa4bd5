Namespace Global.Brinofen.Services
    Partial Public Class InventoryProcessing
        ''' <summary>
        ''' Receives an open supply order at its store on receiveDate; with updateInventory its lines
        ''' go on hand and into the receive log.
        ''' </summary>
        Public Shared Sub EnterpriseReceiveSupplyOrder(ByVal transactionNum As Long, ByVal receiveDate As Date, ByVal userName As String, ByVal revenueCenter As String,
                                                       ByVal updateInventory As Boolean)
            ServicesDb.Query("qryRENVATECInventory_ReceiveSupplyOrder", Nothing, "@iTransaction_num", transactionNum, "@ReceiveDate", receiveDate, "@UserName", userName,
                          "@RevenueCenter", revenueCenter, "@UpdateInventory", updateInventory)
        End Sub

        ''' <summary>Cancels a sent or open transfer of the entity; what was sent goes back on hand at the sending store.</summary>
        Public Shared Function TransferCancel(ByVal transferID As Long, ByVal entityID As Long, ByVal serverTime As Date, ByVal userName As String, ByVal localTime As Date) As Boolean
            Return CompleteTransfer(transferID, entityID, "Open,Sent", "Cancelled", localTime, userName) > 0
        End Function

        ''' <summary>Receives a sent transfer of the entity: its lines go on hand at the receiving store.</summary>
        Public Shared Sub TransferIn(ByVal transferID As Long, ByVal entityID As Long, ByVal serverTime As Date, ByVal userName As String, ByVal localTime As Date)
            CompleteTransfer(transferID, entityID, "Sent", "Received", localTime, userName)
        End Sub

        Friend Shared Function CompleteTransfer(ByVal transferID As Long, ByVal entityID As Long, ByVal fromStatuses As String, ByVal toStatus As String,
                                                ByVal completedDate As Date, ByVal userName As String) As Integer
            Return CInt(ServicesDb.Query("qryRENVATECTransactionTransfer_Complete", Nothing, "@TransactionTransferID", transferID, "@EntityID", entityID,
                                      "@FromStatuses", fromStatuses, "@ToStatus", toStatus, "@CompletedDate", completedDate, "@CompletedBy", userName).Rows(0)(0))
        End Function
    End Class
End Namespace
