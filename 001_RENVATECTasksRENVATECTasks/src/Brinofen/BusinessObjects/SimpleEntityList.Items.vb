Namespace Global.Brinofen.BusinessObjects
    Partial Public Class SimpleEntityList
        Inherits List(Of SimpleEntity)
    End Class
End Namespace
