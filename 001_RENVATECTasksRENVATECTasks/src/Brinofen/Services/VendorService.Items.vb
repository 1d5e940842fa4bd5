Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class VendorService
        Public Shared Function GetVendorByVendorID(ByVal vendorID As Long) As Vendor
            Dim rows = ServicesDb.Query("qryRENVATECVendor_GetByVendorID", Nothing, "@VendorID", vendorID).Rows
            ' Nothing when the ID is unknown. Otherwise the name is set, and WithOrderSettings
            ' adds the code, email and notification flag through a second query.
            Return If(rows.Count = 0, Nothing, WithOrderSettings(New Vendor With {.VendorID = vendorID, .VendorName = rows(0)("VendorName").ToString()}))
        End Function
    End Class
End Namespace
