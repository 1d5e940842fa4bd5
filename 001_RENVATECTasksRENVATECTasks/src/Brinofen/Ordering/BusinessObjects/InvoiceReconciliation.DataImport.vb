Namespace Global.Brinofen.Ordering.BusinessObjects
    ''' <summary>An imported vendor invoice (tbInvoiceReconciliation) with its lines.</summary>
    Partial Public Class InvoiceReconciliation
        Public Property InvoiceReconciliationID As Integer
        Public Property EntityId As Long
        Public Property VendorId As Long
        Public Property InvoiceNumber As String
        ''' <summary>
        ''' Nullable because GetUnReconciledInvoices sets it through ServicesDb.DateOrNothing, so an
        ''' invoice row may leave it empty.
        ''' </summary>
        Public Property InvoiceDate As Date?
        Public Property TotalAmountGross As Decimal
        ''' <summary>
        ''' Holds only rows with an ItemID; an invoice without lines keeps an empty list.
        ''' </summary>
        Public Property Detail As New List(Of InvoiceReconciliationDetail)
    End Class
End Namespace
