Namespace Global.Brinofen.BusinessObjects
    ''' <summary>
    ''' An item as one store keeps it (tbEntityItem). A last date of no activity of its kind is
    ''' MxConstants.DATETIME_NULL; a store that never counted the item has no LastStockCountDate.
    ''' </summary>
    Partial Public Class EntityItem
        Public Property EntityID As Long
        Public Property ItemID As Long
        Public Property InUse As Boolean
        Public Property LastPurchaseDate As Date
        Public Property LastSalesDate As Date
        Public Property LastTransferDate As Date
        Public Property LastStockAdjustDate As Date
        Public Property LastStockCountDate As Date?
    End Class
End Namespace
