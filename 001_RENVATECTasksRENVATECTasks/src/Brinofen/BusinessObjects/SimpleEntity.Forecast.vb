Namespace Global.Brinofen.BusinessObjects
    Partial Public Class SimpleEntity
        Public Property EntityID As Long
    End Class
End Namespace
