' Keeps per-entity day records up to date as a scheduled task. ProcessTask marks the task running,
' calls GenerateDays, then marks it completed in the Finally unless the status is Err.
' GenerateDays first handles trading-day rules: it may rebuild a recent window, then pregenerates
' days for each entity. It then handles market-hours rules by filling in missing markers.
Imports System
Imports Brinofen.BusinessObjects
Imports Brinofen.Services
Imports RENVATEC.Utilities

Partial Public Class TaskTradingDay
    Inherits Task

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name:=Name, LogPath:=LogPath, LockFilePath:=LockFilePath, LockTask:=LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' On this early return the Finally leaves the task in Err.
            If Not SetTaskRunning() Then Return
            GenerateDays()
        Finally
            ' Because this runs in Finally, an exception thrown by GenerateDays still reaches this
            ' check before it propagates out.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub GenerateDays()
        Dim traidingDayRules As MxDayRuleList = MXDayRulesService.ListByRuleType(MxDayRule.RuleType.TradingDay)
        If traidingDayRules IsNot Nothing Then
            ' Errors in this loop are not caught per rule, so one failure ends the loop and skips
            ' the market-hours pass.
            For Each dayRule As MxDayRule In traidingDayRules
                Dim entityID As Long = dayRule.EntityID
                Dim regenerateDaysRange As Long = CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.RegenerateDaysAndShiftsRangeForEntity, entityID, Nothing)
                ' A customisation of zero or less skips the rebuild. For example, 7 rebuilds from
                ' seven days ago to one day ahead of now.
                If regenerateDaysRange > 0 Then
                    DayShiftMarkerService.RebuildDaysAndShiftsForEntity(entityID, DateTime.Now.AddDays(-regenerateDaysRange), DateTime.Now.AddDays(1))
                End If
                DayShiftMarkerService.PregenerateDays(entityID)
            Next
        End If
        Dim marketHoursDayRules As MxDayRuleList = MXDayRulesService.ListByRuleType(MxDayRule.RuleType.MarketHoursDay)
        If marketHoursDayRules IsNot Nothing Then
            For Each dayRule As MxDayRule In marketHoursDayRules
                ' Each rule is isolated, so a failure is logged and the loop continues with the
                ' next entity.
                Try
                    Dim localEntityTime As DateTime = EntityService.GetLocalEntityTime(dayRule.EntityID)
                    ' Looking back HoursDelayToPopulate hours picks the business day whose
                    ' markers are due. For example, with a delay of 6 at 04:00 local time,
                    ' this resolves 22:00 of the previous day.
                    Dim exportDate As DateTime = dayRule.GetBusinessDay(localEntityTime.AddHours(-dayRule.HoursDelayToPopulate))
                    DayShiftMarkerService.PopulateMissingMarkers(dayRule.EntityID, exportDate, localEntityTime, MxDayRule.DayType.MarketHoursDay)
                Catch ex As Exception
                    MxLogger.LogError(MxLogger.LogCategory.Exception, "[TradingDayTask] - Populate missing days failed for EntityID = {0}. Exception: {1}", dayRule.EntityID.ToString(), ex.ToString())
                End Try
            Next
        End If
    End Sub

End Class
