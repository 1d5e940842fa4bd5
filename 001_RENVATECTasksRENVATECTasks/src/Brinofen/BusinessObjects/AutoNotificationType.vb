Namespace Global.Brinofen.BusinessObjects
    Partial Public Class AutoNotification
        ''' <summary>The kinds of notice; tbAutoNotification holds the addresses of each (by number).</summary>
        Public Enum AutoNotificationType
            GeneralNotification
            Exception
            MF_Tax_Invoice
        End Enum
    End Class
End Namespace
