Namespace Global.Brinofen.Services
    Partial Public Class MXDayService
        ''' <summary>The period (StartDate, EndDate, CurrentDate) of the frequency that the trading day closes.</summary>
        Public Shared Function GetPeriodByTradingDayFrequency(ByVal posDayID As Long, ByVal frequency As String) As DataSet
            Return ServicesDb.Fill("qryRENVATECDay_GetPeriodByTradingDayFrequency", Nothing, "@POSDayID", posDayID, "@Frequency", frequency)
        End Function

        ''' <summary>
        ''' The start and end of the store's trading day of that calendar day (tbMXDay); True when it
        ''' has one, otherwise False and the default day of 2 AM to 2 AM.
        ''' </summary>
        Public Shared Function GetForCalendarDay(ByVal entityID As Long, ByVal calendarDay As Date, ByRef dayStart As Date, ByRef dayEnd As Date, Optional ByVal transaction As Object = Nothing) As Boolean
            Dim day = ServicesUtility.GetFirstRow(ServicesDb.Fill("qryRENVATECDay_GetForCalendarDay", Nothing, "@EntityID", entityID, "@CalendarDay", calendarDay.Date))
            dayStart = If(day Is Nothing, calendarDay.Date.AddHours(2), CDate(day("StartTime")))
            dayEnd = If(day Is Nothing, calendarDay.Date.AddDays(1).AddHours(2), CDate(day("EndTime")))
            Return day IsNot Nothing
        End Function
    End Class
End Namespace
