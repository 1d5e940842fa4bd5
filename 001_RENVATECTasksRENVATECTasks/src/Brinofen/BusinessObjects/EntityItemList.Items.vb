Namespace Global.Brinofen.BusinessObjects
    Partial Public Class EntityItemList
        Inherits List(Of EntityItem)
    End Class
End Namespace
