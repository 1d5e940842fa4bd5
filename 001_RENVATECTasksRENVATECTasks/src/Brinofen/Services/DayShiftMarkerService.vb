Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The day and shift markers of the entities' business days (tbDayShiftMarker), made from
    ''' their day rules of the same type.
    ''' </summary>
    Public Class DayShiftMarkerService
        ''' <summary>Makes the trading-day markers of the days fromDate .. toDate anew.</summary>
        Public Shared Sub RebuildDaysAndShiftsForEntity(ByVal entityId As Long, ByVal fromDate As Date, ByVal toDate As Date)
            Dim dayType = MxDayRule.DayType.TradingDay.ToString()
            ServicesDb.Query("qryRENVATECDayShiftMarker_Delete", Nothing, "@EntityID", entityId, "@DayType", dayType, "@FromDate", fromDate.Date, "@ToDate", toDate.Date)
            Generate(entityId, dayType, fromDate, toDate)
        End Sub

        ''' <summary>Makes the missing trading-day markers of the rule's DaysToPregenerate days from the entity's today.</summary>
        Public Shared Sub PregenerateDays(ByVal entityId As Long)
            Generate(entityId, MxDayRule.DayType.TradingDay.ToString(), EntityService.GetLocalEntityTime(entityId), Nothing)
        End Sub

        ''' <summary>Makes the markers of the days after the entity's last marked day of the type, up to exportDate.</summary>
        Public Shared Sub PopulateMissingMarkers(ByVal entityId As Long, ByVal exportDate As Date, ByVal localTime As Date, ByVal dayType As MxDayRule.DayType)
            ServicesDb.Query("qryRENVATECDayShiftMarker_PopulateMissing", Nothing, "@EntityID", entityId, "@DayType", dayType.ToString(), "@ExportDate", exportDate.Date, "@EntityTime", localTime)
        End Sub

        Private Shared Sub Generate(ByVal entityId As Long, ByVal dayType As String, ByVal fromDate As Date, ByVal toDate As Date?)
            ServicesDb.Query("qryRENVATECDayShiftMarker_Generate", Nothing, "@EntityID", entityId, "@DayType", dayType, "@FromDate", fromDate.Date,
                             "@ToDate", If(toDate.HasValue, CObj(toDate.Value.Date), Nothing), "@CreatedTime", EntityService.GetLocalEntityTime(entityId))
        End Sub
    End Class
End Namespace
