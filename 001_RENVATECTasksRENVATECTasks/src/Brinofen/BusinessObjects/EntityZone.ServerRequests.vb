Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A store of a zone.</summary>
    Partial Public Class EntityZone
        Public Property EntityID As Long
        Public Property Entity As String
    End Class
End Namespace
