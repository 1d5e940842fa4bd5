Namespace Global.Brinofen.Ordering.BusinessObjects
    ''' <summary>A supply order as it waits for its vendor invoice.</summary>
    Partial Public Class PurchaseOrder
        Public Property SupplyOrder As Brinofen.BusinessObjects.TransactionSupplyOrder
        Public Property EntityId As Long
        Public Property VendorId As Long
        Public Property OrderNumber As String
        Public Property [Date] As Date
        Public Property InvoiceNumber As String
        ''' <summary>The order's lines at their purchase prices, with tax.</summary>
        Public Property ExpectedAmountGross As Decimal
    End Class
End Namespace
