Namespace Global.Brinofen.Services.Projections
    ''' <summary>The forecasting cache (tbForecastingCache): an entity's forecasts summed by day.</summary>
    Public Class ForecastingCacheService
        ''' <summary>Drops the entity's cached days and caches its forecasts from today on.</summary>
        Public Shared Sub CleanUpAndUpdateForecastingCache(ByVal entityId As Long)
            ServicesDb.Query("qryRENVATECForecastingCache_CleanUpAndUpdate", Nothing, "@EntityID", entityId)
        End Sub
    End Class
End Namespace
