Imports RENVATEC.Generic

Namespace Global.Brinofen.Services
    ''' <summary>The head-office billing rows (tbTransactionHOBilling) of the stores' weekly returns.</summary>
    Public Class TransactionHOBillingService
        Public Shared Sub UpdateInvoiceStatus(ByVal transactionHOBillingID As Long, ByVal invoiceStatus As Integer)
            RunProcedure("qryRENVATECTransactionHOBilling_UpdateInvoiceStatus", New Dictionary(Of String, Object) From {
                {"@TransactionHOBillingID", transactionHOBillingID}, {"@InvoiceStatus", invoiceStatus}})
        End Sub
    End Class
End Namespace
