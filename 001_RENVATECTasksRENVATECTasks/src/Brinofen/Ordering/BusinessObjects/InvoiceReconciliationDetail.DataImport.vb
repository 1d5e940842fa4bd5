Namespace Global.Brinofen.Ordering.BusinessObjects
    Partial Public Class InvoiceReconciliationDetail
        Public Property ItemId As Long
        Public Property Quantity As Decimal
        Public Property UnitPrice As Decimal
        ''' <summary>
        ''' Each value is read with CDec from the invoice query row, so a DBNull column throws
        ''' there.
        ''' </summary>
        Public Property TaxAmount As Decimal
    End Class
End Namespace
