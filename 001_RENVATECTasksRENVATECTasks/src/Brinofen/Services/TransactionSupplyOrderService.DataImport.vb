Imports StructureMap
Imports Brinofen.BusinessObjects
Imports Brinofen.Common.Utils
Imports Brinofen.Ordering.BusinessObjects
Imports Brinofen.Ordering.BusinessObjects.Ordering
Imports Brinofen.Ordering.Services.Interfaces

Namespace Global.Brinofen.Services
    <Pluggable("Default")>
    Partial Public Class TransactionSupplyOrderService
        Implements ITransactionSupplyOrderService

        ''' <summary>
        ''' Builds one PurchaseOrder for each supply order the query returns for the store, vendor
        ''' and date range. The supplyOrderId and the range's bounds go to the query unchanged, and
        ''' header values are read from the group's first row.
        ''' </summary>
        Public Function GetUnReconciledPurchaseOrders(ByVal entityId As Integer, ByVal vendorId As Integer, ByVal supplyOrderId As Integer, ByVal range As DateTimeRange) As IEnumerable(Of PurchaseOrder) Implements ITransactionSupplyOrderService.GetUnReconciledPurchaseOrders
            Dim rows = ServicesDb.Query("qryRENVATECTransactionSupplyOrder_ListUnReconciled", Nothing, "@EntityID", entityId, "@VendorID", vendorId, "@TransactionSupplyOrderID", supplyOrderId,
                                     "@StartDate", range.Start, "@EndDate", range.End).Rows.Cast(Of DataRow)()
            ' Rows are grouped by TransactionSupplyOrderID because each row carries one detail
            ' line plus repeated header columns; for example, three rows with ID 42 give one order
            ' with up to three details. ToList reads all the groups at once.
            Return rows.GroupBy(Function(r) CInt(r("TransactionSupplyOrderID"))).Select(
                Function(g)
                    Dim r = g.First()
                    Dim order As New TransactionSupplyOrder With {.TransactionSupplyOrderID = g.Key, .EntityID = CLng(r("EntityID"))}
                    ' Rows with a null ItemID add no detail line, so an order whose rows all lack
                    ' an item still comes back, with an empty detail list.
                    order.TransactionSupplyOrderDetail.AddRange(g.Where(Function(d) Not IsDBNull(d("ItemID"))).Select(Function(d) New TransactionSupplyOrderDetail With {
                        .ItemID = CLng(d("ItemID")), .OrderedQuantity = CDec(d("OrderedQuantity")), .PurchaseUnitPrice = CDec(d("PurchaseUnitPrice")),
                        .IsTaxable = CBool(d("IsTaxable")), .AmountTax = CDec(d("AmountTax"))}))
                    ' OrderNumber goes through Convert.ToString, which turns a database null into
                    ' an empty string, while InvoiceNumber uses CStr and so needs a non-null
                    ' value.
                    Return New PurchaseOrder With {.SupplyOrder = order, .EntityId = order.EntityID, .VendorId = CLng(r("VendorID")), .OrderNumber = Convert.ToString(r("OrderNumber")),
                        .Date = CDate(r("OrderDate")), .InvoiceNumber = CStr(r("InvoiceNumber")), .ExpectedAmountGross = CDec(r("ExpectedAmountGross"))}
                End Function).ToList()
        End Function
    End Class
End Namespace
