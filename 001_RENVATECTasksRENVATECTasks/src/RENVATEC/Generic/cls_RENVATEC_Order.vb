Imports Brinofen.Configuration
Imports Brinofen.Services
Imports RENVATEC.Utilities

Namespace Global.RENVATEC.Generic.RENVATECOrder
    ''' <summary>Online (purchase) orders of the stores.</summary>
    Public Class cls_RENVATEC_Order
        ''' <summary>
        ''' Mails the supply order to its vendor's address with the order file (the PDF, when one is
        ''' given) attached; with copyToStore "1" the store's contact gets a copy.
        ''' </summary>
        Public Shared Sub EMailPurchaseOrder(ByVal salesOrderID As String, ByVal supplyOrderNum As String, ByVal userName As String, ByVal siteName As String,
                                             ByVal sentBy As String, ByVal copyToStore As String, ByVal orderFile As String)
            Dim order = TransactionSupplyOrderService.GetSupplyOrder(CLng(supplyOrderNum))
            Dim store = EntityService.GetEntityByEntityID(order.EntityID)
            Dim body = String.Format("Purchase Order # {0} from {1} ({2}), required {3:dd MMM yyyy}. Ordered by {4}, sent by {5}. Our reference: {6}.",
                                     order.iTransaction_num, store?.Entity, siteName, order.iRequired_dt, userName, sentBy, salesOrderID)
            MxMail.SendEmailMessage(body, String.Format("{0}: Purchase Order # {1}", siteName, order.iTransaction_num), MxAppSettings.SmtpFrom,
                                    VendorService.GetVendorByVendorID(order.VendorID).Email, If(copyToStore = "1", store?.Contact_Email, ""), "", orderFile, False,
                                    MxAppSettings.SmtpServer, Nothing)
        End Sub
    End Class
End Namespace
