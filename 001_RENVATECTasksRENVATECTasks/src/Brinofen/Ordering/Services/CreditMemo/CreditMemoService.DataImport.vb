Imports StructureMap
Imports Brinofen.Ordering.BusinessObjects.CreditMemo
Imports Brinofen.Ordering.Services.Interfaces.CreditMemo
Imports Brinofen.Services

Namespace Global.Brinofen.Ordering.Services.CreditMemo
    <Pluggable("Default")>
    Partial Public Class CreditMemoService
        Implements ICreditMemoService

        Public Function ListForInvoiceReconciliation(ByVal includeClosed As Boolean, ByVal vendorId As Long, ByVal entityIds As String, ByVal startDate As Date, ByVal endDate As Date) As IEnumerable(Of TransactionCreditMemo) Implements ICreditMemoService.ListForInvoiceReconciliation
            ' The vendor id is narrowed with CInt, so an id beyond the Integer range throws
            ' OverflowException before the query runs; entityIds passes through as the
            ' comma-separated string.
            Dim rows = ServicesDb.Query("qryRENVATECTransactionCreditMemo_ListForInvoiceReconciliation", Nothing, "@IncludeClosed", includeClosed, "@VendorID", CInt(vendorId),
                                     "@EntityIDs", entityIds, "@StartDate", startDate, "@EndDate", endDate).Rows.Cast(Of DataRow)()
            ' Each row is one memo line with the header columns repeated, so grouping by
            ' TransactionCreditMemoID rebuilds the memos: three rows with ID 7 give one memo with
            ' three details. ToList runs this once.
            Return rows.GroupBy(Function(r) CInt(r("TransactionCreditMemoID"))).Select(
                Function(g)
                    Dim r = g.First()
                    Dim memo As New TransactionCreditMemo With {.TransactionCreditMemoID = g.Key, .EntityID = CLng(r("EntityID")), .VendorID = CLng(r("VendorID")),
                        .InvoiceNumber = CStr(r("InvoiceNumber")), .ClaimAmount = CDec(r("ClaimAmount")), .ClaimTaxAmount = CDec(r("ClaimTaxAmount"))}
                    ' A row with a DBNull ItemID supplies the header but no detail, so such a memo
                    ' ends with an empty list.
                    memo.TransactionCreditMemoDetails.AddRange(g.Where(Function(d) Not IsDBNull(d("ItemID"))).Select(Function(d) New TransactionCreditMemoDetails With {
                        .ItemID = CLng(d("ItemID")), .InvoicedQty = CDec(d("InvoicedQty")), .ClaimQty = CDec(d("ClaimQty"))}))
                    Return memo
                End Function).ToList()
        End Function
    End Class
End Namespace
