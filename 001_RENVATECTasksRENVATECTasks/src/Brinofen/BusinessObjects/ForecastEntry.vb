Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A forecast to generate: an entity's entry and the rule it follows (tbForecastEntry).</summary>
    Public Class ForecastEntry
        Public Property ForecastEntryId As Integer
        Public Property EntityId As Long
        Public Property Name As String
        Public Property ForecastRuleName As String
    End Class

    Public Class ForecastEntryList
        Inherits List(Of ForecastEntry)
    End Class
End Namespace
