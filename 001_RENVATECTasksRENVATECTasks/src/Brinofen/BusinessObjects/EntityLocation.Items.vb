Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A storage location of a store (tbEntityLocation), whose items are counted along a travel path.</summary>
    Partial Public Class EntityLocation
        Public Property EntityLocationID As Long
        Public Property EntityID As Long
        Public Property Location As String
    End Class

    Partial Public Class EntityLocationList
        Inherits List(Of EntityLocation)
    End Class
End Namespace
