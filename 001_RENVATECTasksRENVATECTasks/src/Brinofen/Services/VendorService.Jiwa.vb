Namespace Global.Brinofen.Services
    Partial Public Class VendorService
        Public Shared Function GetByName(ByVal vendorName As String) As DataRow
            ' GetFirstRow picks the first row of the filled result for that name.
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxVendor_GetByName", Nothing, "@VendorName", vendorName))
        End Function
    End Class
End Namespace
