Namespace Global.Brinofen.BusinessObjects.Labour
    ''' <summary>A store's labour (business) day.</summary>
    Partial Public Class LabourDay
        Public Property EntityId As Long
        Public Property [Date] As Date
    End Class
End Namespace
