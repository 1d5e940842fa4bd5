Namespace Global.Brinofen.BusinessObjects
    ''' <summary>
    ''' How an entity's business days run (tbMxDayRule): a day starts at DayStartTime; markers for a
    ''' day are populated HoursDelayToPopulate hours after it.
    ''' </summary>
    Public Class MxDayRule
        Public Enum RuleType
            TradingDay
            MarketHoursDay
        End Enum

        ''' <summary>The kinds of day that markers are made for, one for each rule type.</summary>
        Public Enum DayType
            TradingDay
            MarketHoursDay
        End Enum

        Public Property EntityID As Long
        Public Property DayStartTime As TimeSpan
        Public Property HoursDelayToPopulate As Short

        ''' <summary>The business day the time falls in: before DayStartTime it is the day before.</summary>
        Public Function GetBusinessDay(ByVal time As Date) As Date
            Return If(time.TimeOfDay < DayStartTime, time.Date.AddDays(-1), time.Date)
        End Function
    End Class

    Public Class MxDayRuleList
        Inherits List(Of MxDayRule)
    End Class
End Namespace
