Imports System.Data.SqlClient
Imports Brinofen.Services
Imports RENVATEC.Generic

Namespace Global.Brinofen.Polling
    ''' <summary>A stock movement of a store's item at a time; a posting works out a quantity not given.</summary>
    Public Class RegularInventoryItem
        Public Sub New(ByVal entityID As Long, ByVal itemID As Long, ByVal transactionDate As Date, ByVal quantity As Decimal?)
            Me.EntityID = entityID
            Me.ItemID = itemID
            Me.TransactionDate = transactionDate
            Me.Quantity = quantity
        End Sub

        Public ReadOnly Property EntityID As Long
        Public ReadOnly Property ItemID As Long
        Public ReadOnly Property TransactionDate As Date
        Public Property Quantity As Decimal?

        ''' <summary>
        ''' The end-of-day adjustment (tbTransactionStockAdjust, reason EOD): writes off what is on
        ''' hand at the time (the last count before it plus the adjustments since), so none is left.
        ''' </summary>
        Public Sub UpdateInventory_EODAdjust(ByVal transaction As SqlTransaction)
            Quantity = ServicesDb.Query("qryRENVATECTransactionStockAdjust_EODAdjust", transaction, "@EntityID", EntityID, "@ItemID", ItemID, "@AdjustDate", TransactionDate).Rows(0)("Quantity")
        End Sub

        ''' <summary>Reports the movement in the store's polled log (tbPolledLog).</summary>
        Public Sub SendInventoryMessage()
            RENVATECPolledLog.PolledLog_Insert(EntityID, TransactionDate.ToString("yyyy-MM-dd"), TransactionDate.ToString("HH:mm:ss"), "", "", "Inventory", 0, "End of day inventory adjustment",
                                               "System", 1, 0, String.Format("ItemID: {0} Quantity: {1:0.####}", ItemID, Quantity), "", "TaskEndOfDayInventory", "")
        End Sub
    End Class
End Namespace
