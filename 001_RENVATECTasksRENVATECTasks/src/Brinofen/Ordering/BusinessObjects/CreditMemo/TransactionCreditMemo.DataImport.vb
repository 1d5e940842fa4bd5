Namespace Global.Brinofen.Ordering.BusinessObjects.CreditMemo
    Partial Public Class TransactionCreditMemo
        Public Property TransactionCreditMemoID As Integer
        Public Property EntityID As Long
        Public Property VendorID As Long
        Public Property InvoiceNumber As String
        Public Property ClaimAmount As Decimal
        Public Property ClaimTaxAmount As Decimal
        ''' <summary>
        ''' Starts empty on each new memo; ListForInvoiceReconciliation adds only rows that carry an
        ''' ItemID, so a memo without lines keeps this list empty.
        ''' </summary>
        Public Property TransactionCreditMemoDetails As New List(Of TransactionCreditMemoDetails)
    End Class
End Namespace
