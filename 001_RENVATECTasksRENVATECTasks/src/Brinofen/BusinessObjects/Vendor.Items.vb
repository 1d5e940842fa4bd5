Namespace Global.Brinofen.BusinessObjects
    Partial Public Class Vendor
        ''' <summary>
        ''' Long, so an unset vendor ID is 0, never Nothing.
        ''' </summary>
        Public Property VendorID As Long
        Public Property VendorName As String
    End Class
End Namespace
