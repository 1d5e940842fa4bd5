Namespace Global.Brinofen.Ordering.BusinessObjects.CreditMemo
    Partial Public Class TransactionCreditMemoDetails
        Public Property ItemID As Long
        Public Property InvoicedQty As Decimal
        ''' <summary>
        ''' Both quantities are read with CDec from the same credit memo query row, so a DBNull
        ''' column throws.
        ''' </summary>
        Public Property ClaimQty As Decimal
    End Class
End Namespace
