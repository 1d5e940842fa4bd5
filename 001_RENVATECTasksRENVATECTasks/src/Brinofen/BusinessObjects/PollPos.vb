Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A POS type that is polled.</summary>
    Public Class PollPos
        Public Property PollPOSID As Integer
        Public Property RegisterType As String
    End Class

    ''' <summary>A store's polling of a POS, under its POS store code.</summary>
    Public Class PollConfiguration
        Public Property EntityID As Integer
        Public Property PollPOSID As Integer
        Public Property POSStoreCode As String
    End Class
End Namespace
