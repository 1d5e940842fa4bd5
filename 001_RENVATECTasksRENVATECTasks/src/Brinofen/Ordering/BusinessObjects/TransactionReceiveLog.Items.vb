Namespace Global.Brinofen.Ordering.BusinessObjects
    ''' <summary>One receipt of a vendor code's goods at a store (tbTransactionReceiveLog).</summary>
    Partial Public Class TransactionReceiveLog
        Public Property ReceivedDate As Date
        Public Property InventoryUnitCost As Decimal
        Public Property InventoryAmt As Decimal
    End Class
End Namespace
