Namespace Global.Brinofen.BusinessObjects
    Partial Public Class Vendor
        Public Property VendorCode As String
        Public Property Email As String
        ''' <summary>
        ''' A Boolean, so it is False on a new Vendor until loaded.
        ''' </summary>
        Public Property SendScheduledOrderNotification As Boolean
    End Class
End Namespace
