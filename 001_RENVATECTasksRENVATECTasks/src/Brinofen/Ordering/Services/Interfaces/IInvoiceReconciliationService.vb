Imports StructureMap
Imports Brinofen.Common.Utils
Imports Brinofen.Ordering.BusinessObjects
Imports Brinofen.Ordering.BusinessObjects.CreditMemo

Namespace Global.Brinofen.Ordering.Services.Interfaces
    ''' <summary>Vendor invoices and their match with orders; IoC gives InvoiceReconciliationService.</summary>
    <PluginFamily()>
    Public Interface IInvoiceReconciliationService
        ''' <summary>The open invoices of the store (0: all) dated in the range.</summary>
        Function GetUnReconciledInvoices(ByVal context As Object, ByVal entityId As Integer, ByVal range As DateTimeRange) As IEnumerable(Of InvoiceReconciliation)
        ''' <summary>Matches the order with the invoice and/or credit memo: the order's id, or -1 to -4 (see the implementation).</summary>
        Function Reconcile(ByVal purchaseOrder As PurchaseOrder, ByVal invoice As InvoiceReconciliation, ByVal reconcileDate As Date, ByVal comment As String, ByVal creditMemo As TransactionCreditMemo, ByVal flag As Boolean, ByVal supplyOrderService As ITransactionSupplyOrderService, ByVal copyInvoiceToComments As Boolean) As Integer
    End Interface
End Namespace
