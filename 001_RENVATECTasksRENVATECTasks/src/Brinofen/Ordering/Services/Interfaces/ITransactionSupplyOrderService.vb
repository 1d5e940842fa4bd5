Imports StructureMap
Imports Brinofen.Common.Utils
Imports Brinofen.Ordering.BusinessObjects

Namespace Global.Brinofen.Ordering.Services.Interfaces
    ''' <summary>Supply (purchase) orders; IoC gives Brinofen.Services.TransactionSupplyOrderService.</summary>
    <PluginFamily()>
    Public Interface ITransactionSupplyOrderService
        ''' <summary>Orders dated in the range with no invoice or credit memo matched, of the store, vendor and order (0: all).</summary>
        Function GetUnReconciledPurchaseOrders(ByVal entityId As Integer, ByVal vendorId As Integer, ByVal supplyOrderId As Integer, ByVal range As DateTimeRange) As IEnumerable(Of PurchaseOrder)
    End Interface
End Namespace
