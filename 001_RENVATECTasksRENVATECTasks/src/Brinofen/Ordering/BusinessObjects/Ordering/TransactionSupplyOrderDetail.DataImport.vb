Namespace Global.Brinofen.Ordering.BusinessObjects.Ordering
    Partial Public Class TransactionSupplyOrderDetail
        Public Property ItemID As Long
        Public Property OrderedQuantity As Decimal
        Public Property PurchaseUnitPrice As Decimal
        Public Property IsTaxable As Boolean
        ''' <summary>
        ''' A stored amount that this class never computes from IsTaxable, OrderedQuantity or
        ''' PurchaseUnitPrice.
        ''' </summary>
        Public Property AmountTax As Decimal
    End Class
End Namespace
