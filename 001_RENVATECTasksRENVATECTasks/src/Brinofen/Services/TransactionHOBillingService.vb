Imports RENVATEC.Generic

Namespace Global.Brinofen.Services
    ''' <summary>The head-office billing rows (tbTransactionHOBilling) of the stores' weekly returns.</summary>
    Public Class TransactionHOBillingService
        ''' <summary>
        ''' Runs the update without reading a result, so the caller is not told whether a row with
        ''' that ID existed.
        ''' </summary>
        Public Shared Sub UpdateInvoiceStatus(ByVal transactionHOBillingID As Long, ByVal invoiceStatus As Integer)
            ServicesDb.Execute("qryRENVATECTransactionHOBilling_UpdateInvoiceStatus", Nothing, "@TransactionHOBillingID", transactionHOBillingID, "@InvoiceStatus", invoiceStatus)
        End Sub
    End Class
End Namespace
