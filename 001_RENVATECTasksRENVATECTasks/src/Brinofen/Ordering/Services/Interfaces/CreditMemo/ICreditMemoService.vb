Imports StructureMap
Imports Brinofen.Ordering.BusinessObjects.CreditMemo

Namespace Global.Brinofen.Ordering.Services.Interfaces.CreditMemo
    ''' <summary>Credit memos; IoC gives Brinofen.Ordering.Services.CreditMemo.CreditMemoService.</summary>
    <PluginFamily()>
    Public Interface ICreditMemoService
        ''' <summary>The vendor's credit memos for the stores (comma-separated ids) dated from start to end; closed ones only when asked.</summary>
        Function ListForInvoiceReconciliation(ByVal includeClosed As Boolean, ByVal vendorId As Long, ByVal entityIds As String, ByVal startDate As Date, ByVal endDate As Date) As IEnumerable(Of TransactionCreditMemo)
    End Interface
End Namespace
