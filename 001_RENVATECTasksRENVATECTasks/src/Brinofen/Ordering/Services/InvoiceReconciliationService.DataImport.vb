Imports StructureMap
Imports Brinofen.Common.Utils
Imports Brinofen.Ordering.BusinessObjects
Imports Brinofen.Ordering.BusinessObjects.CreditMemo
Imports Brinofen.Ordering.Services.Interfaces
Imports Brinofen.Services

Namespace Global.Brinofen.Ordering.Services
    <Pluggable("Default")>
    Partial Public Class InvoiceReconciliationService
        Implements IInvoiceReconciliationService

        Public Function GetUnReconciledInvoices(ByVal context As Object, ByVal entityId As Integer, ByVal range As DateTimeRange) As IEnumerable(Of InvoiceReconciliation) Implements IInvoiceReconciliationService.GetUnReconciledInvoices
            Dim rows = ServicesDb.Query("qryRENVATECInvoiceReconciliation_ListUnReconciled", Nothing, "@EntityID", entityId, "@StartDate", range.Start, "@EndDate", range.End).Rows.Cast(Of DataRow)()
            ' Each row is one invoice line with the header repeated, so grouping by
            ' InvoiceReconciliationID and reading the header from the group's first row gives one
            ' invoice per ID. ToList builds the list once, so callers get a fixed list.
            Return rows.GroupBy(Function(r) CInt(r("InvoiceReconciliationID"))).Select(
                Function(g)
                    Dim r = g.First()
                    ' InvoiceDate goes through DateOrNothing because it may be null; the other
                    ' header columns are read with CStr, CDec and CLng and would throw on DBNull.
                    Dim invoice As New InvoiceReconciliation With {.InvoiceReconciliationID = g.Key, .EntityId = CLng(r("EntityID")), .VendorId = CLng(r("VendorID")),
                        .InvoiceNumber = CStr(r("InvoiceNumber")), .InvoiceDate = ServicesDb.DateOrNothing(r("InvoiceDate")), .TotalAmountGross = CDec(r("TotalAmountGross"))}
                    ' Rows with a DBNull ItemID add only the header, which leaves an invoice with
                    ' no lines.
                    invoice.Detail.AddRange(g.Where(Function(d) Not IsDBNull(d("ItemID"))).Select(Function(d) New InvoiceReconciliationDetail With {
                        .ItemId = CLng(d("ItemID")), .Quantity = CDec(d("Quantity")), .UnitPrice = CDec(d("UnitPrice")), .TaxAmount = CDec(d("TaxAmount"))}))
                    Return invoice
                End Function).ToList()
        End Function

        ''' <summary>
        ''' Marks the order, the invoice and the credit memo as matched, with the comment (and the
        ''' invoice number when copyInvoiceToComments). Returns the order's id, or -1 the order
        ''' already has an invoice, -2 it already has a credit memo, -3 neither invoice nor credit
        ''' memo given, -4 no order given. The flag and the order service are not read here.
        ''' </summary>
        Public Function Reconcile(ByVal purchaseOrder As PurchaseOrder, ByVal invoice As InvoiceReconciliation, ByVal reconcileDate As Date, ByVal comment As String, ByVal creditMemo As TransactionCreditMemo, ByVal flag As Boolean, ByVal supplyOrderService As ITransactionSupplyOrderService, ByVal copyInvoiceToComments As Boolean) As Integer Implements IInvoiceReconciliationService.Reconcile
            ' The checks run in order, so a missing order gives -4 even when the invoice and the
            ' memo are missing too; -1 and -2 come only from the query's Result.
            If purchaseOrder Is Nothing Then Return -4
            If invoice Is Nothing AndAlso creditMemo Is Nothing Then Return -3
            ' For example, comment "late" with invoice number "A12" becomes "late Invoice#: A12";
            ' without an invoice the comment stays unchanged even when copyInvoiceToComments is
            ' set.
            If copyInvoiceToComments AndAlso invoice IsNot Nothing Then comment = String.Format("{0} Invoice#: {1}", comment, invoice.InvoiceNumber)
            ' purchaseOrder.SupplyOrder must be set, since only purchaseOrder itself is checked
            ' above. A missing invoice or memo is sent as Nothing, and the first row's Result
            ' becomes the order's id or a negative code through CInt.
            Return CInt(ServicesDb.Query("qryRENVATECInvoiceReconciliation_Reconcile", Nothing, "@TransactionSupplyOrderID", purchaseOrder.SupplyOrder.TransactionSupplyOrderID,
                "@InvoiceReconciliationID", If(invoice Is Nothing, Nothing, CObj(invoice.InvoiceReconciliationID)),
                "@TransactionCreditMemoID", If(creditMemo Is Nothing, Nothing, CObj(creditMemo.TransactionCreditMemoID)),
                "@ReconciledDate", reconcileDate, "@ReconcileComment", comment).Rows(0)("Result"))
        End Function
    End Class
End Namespace
