Namespace Global.Brinofen.BusinessObjects
    Partial Public Class SimpleEntity
        Public Property EntityID As Long
        Public Property Entity As String
    End Class
End Namespace
