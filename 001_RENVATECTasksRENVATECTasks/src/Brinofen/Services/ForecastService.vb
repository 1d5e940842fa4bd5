Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>Forecasts of the entities' polled amounts (tbForecastEntry, tbForecastRule, tbForecast).</summary>
    Public Class ForecastService
        Public Shared Function ListEntriesForGeneration() As ForecastEntryList
            Dim entries As New ForecastEntryList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECForecast_ListEntriesForGeneration", Nothing).Rows
                entries.Add(New ForecastEntry With {.ForecastEntryId = row("ForecastEntryID"), .EntityId = row("EntityID"), .Name = row("Name"), .ForecastRuleName = row("ForecastRuleName")})
            Next
            Return entries
        End Function

        ''' <summary>Forecasts the days fromDate .. fromDate + days - 1 of the entry, replacing earlier forecasts of them.</summary>
        Public Shared Sub GenerateAdjusted(ByVal forecastEntryId As Integer, ByVal fromDate As Date, ByVal days As Integer)
            ServicesDb.Query("qryRENVATECForecast_GenerateAdjusted", Nothing, "@ForecastEntryID", forecastEntryId, "@FromDate", fromDate.Date, "@Days", days)
        End Sub

        ''' <summary>Deletes the forecasts of days already gone.</summary>
        Public Shared Sub Purge()
            ServicesDb.Query("qryRENVATECForecast_Purge", Nothing)
        End Sub
    End Class
End Namespace
