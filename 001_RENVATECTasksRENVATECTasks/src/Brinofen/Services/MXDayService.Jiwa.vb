Namespace Global.Brinofen.Services
    Partial Public Class MXDayService
        ''' <summary>The accounts exports a trading day is marked for (tbMXDay.*Exported).</summary>
        Public Enum AccountsExportType
            DailySales = 1
            WeeklySales = 2
            WeeklyTransactions = 3
        End Enum

        ''' <summary>Past days not yet exported as daily sales: MXDayID, EntityID, CalendarDay.</summary>
        Public Shared Function GetPendingDaysForAccountsExport() As DataSet
            Return ServicesDb.Fill("qryMxDay_ListPendingDailySales", Nothing)
        End Function

        ''' <summary>Ended weeks not yet exported: MXDayID (the week's last day), EntityID, StartDate, EndDate.</summary>
        Public Shared Function GetPendingWeeksForAccountsExport(ByVal exportType As AccountsExportType) As DataSet
            Return ServicesDb.Fill("qryMxDay_ListPendingWeeks", Nothing, "@ExportType", CInt(exportType))
        End Function

        Public Shared Sub UpdateAccountsExport(ByVal mxDayID As Long, ByVal exportType As AccountsExportType)
            ServicesDb.Execute("qryMxDay_UpdateAccountsExport", Nothing, "@MXDayID", mxDayID, "@ExportType", CInt(exportType))
        End Sub

        Public Shared Function ListByEntityDateRange(ByVal entityID As Long, ByVal startDate As Date, ByVal endDate As Date) As DataSet
            Return ServicesDb.Fill("qryMxDay_ListByEntityDateRange", Nothing, "@EntityID", entityID, "@StartDate", startDate, "@EndDate", endDate)
        End Function

        Public Shared Function ListAllByCalendarDay(ByVal entityID As Long, ByVal calendarDay As Date) As DataRow
            Return ServicesUtility.GetFirstRow(ListByEntityDateRange(entityID, calendarDay, calendarDay))
        End Function

        ''' <summary>The trading times of the calendar days startDate to endDate: the first day's start and the last day's end.</summary>
        Public Shared Sub GetForCalendarDayRange(ByVal entityID As Long, ByVal startDate As Date, ByVal endDate As Date, ByRef startTime As DateTime, ByRef endTime As DateTime)
            Dim row = ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxDay_GetForCalendarDayRange", Nothing, "@EntityID", entityID, "@StartDate", startDate, "@EndDate", endDate))
            startTime = CDate(row("StartTime"))
            endTime = CDate(row("EndTime"))
        End Sub
    End Class
End Namespace
