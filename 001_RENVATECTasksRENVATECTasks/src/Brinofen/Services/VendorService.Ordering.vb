Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class VendorService
        ''' <summary>The vendor with its code, mail address and whether it gets the scheduled orders report.</summary>
        Friend Shared Function WithOrderSettings(ByVal vendor As Vendor) As Vendor
            Dim rows = ServicesDb.Query("qryRENVATECVendor_GetOrderSettings", Nothing, "@VendorID", vendor.VendorID).Rows
            vendor.VendorCode = Convert.ToString(rows(0)("VendorCode"))
            vendor.Email = Convert.ToString(rows(0)("Email"))
            vendor.SendScheduledOrderNotification = CBool(rows(0)("SendScheduledOrderNotification"))
            Return vendor
        End Function
    End Class
End Namespace
