Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A store, office or site (tbEntity).</summary>
    Partial Public Class Entity
        Public Property EntityID As Long
        Public Property Entity As String
    End Class
End Namespace
