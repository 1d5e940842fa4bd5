' Checks each online store's attendance for its current labour day against the store's work
' restriction rules. It raises a labour alert listing every validation message flagged to show an
' alert. ProcessTask runs a single pass and then marks the task completed.
' ProcessProActiveStoreAlerts does the per-store work, and SendAlertMessage builds the alert. When
' PreviousLabourAlertsNotAcknowledged returns a non-zero id, SendAlertMessage passes it for
' removal before inserting the new alert for the store's alert users.
Imports System.Collections.Generic
Imports Brinofen.Common
Imports Brinofen.Common.Domain
Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.BaseSystem.AutoNotification
Imports Brinofen.BusinessObjects.BaseSystem.Rules
Imports Brinofen.BusinessObjects.Labour
Imports Mx.BusinessObjects.Labour.DTOs
Imports Brinofen.Services
Imports Brinofen.Services.BaseSystem.AutoNotification
Imports Brinofen.Services.BaseSystem.Rules
Imports Brinofen.Services.Labour
Imports Brinofen.Services.Labour.Rules
Imports Brinofen.Services.Interfaces.Labour

Public Class TaskProactiveStoreAlert
    Inherits Task

    Private Const notifyWho As String = "StoreContact"
    ''' <summary>
    ''' Resolved from the IoC container on every access rather than held in a field.
    ''' </summary>
    Private Shared ReadOnly Property LabourDayService() As ILabourDayService
        Get
            Return IoC.Resolve(Of ILabourDayService)()
        End Get
    End Property

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub
    Public Overrides Sub ProcessTask()

        ' Runs once, with no loop. The Finally also runs on the early Exit Sub and completes the
        ' task unless the status is Err.
        Try
            ' If this task is already running then exit
            If Not Me.SetTaskRunning() Then Exit Sub

            Me.SetStatusMsg("Processing pro-active store alerts")

            ProcessProActiveStoreAlerts()

        Finally
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try
    End Sub

    Private Sub ProcessProActiveStoreAlerts()
        Dim activeEntities As SimpleEntityList
        activeEntities = EntityService.ListByOnlineEntityTypeID(EntityType.Store)
        For Each entity As SimpleEntity In activeEntities
            ' The labour day comes from each store's own local time, so each store is checked
            ' against its own current day.
            Dim currentTime As Date = EntityService.GetLocalEntityTime(entity.EntityID)
            Dim currentLabourDay As LabourDay = LabourDayService.GetLabourDayForCalendarDay(entity.EntityID, currentTime)
            Dim shifts = WorkedShiftService.GetAttendanceForDay(entity.EntityID, currentLabourDay.Date)

            If shifts.Count > 0 Then
                ' Only looked up when the store has shifts. The WorkRestrictionRuleGroup is taken
                ' from the store's labour rule groups.
                Dim workRestrictionRuleGroupForStore As WorkRestrictionRuleGroup = RuleService.LoadByEntityId(CType(RuleModule.Labour, Integer), entity.EntityID).RuleGroups.FindByType(Of WorkRestrictionRuleGroup)()

                ' First clear any validation result messages
                For Each shift As IWorkedShift In shifts
                    ' Cleared so that the query below only sees results from this Validate call.
                    shift.ValidationResults.Clear()
                Next

                ' Force threshold checking
                workRestrictionRuleGroupForStore.ApplyThreshold = True
                workRestrictionRuleGroupForStore.Validate(shifts)

                ' Any validation errors will cause an alert to be sent
                Dim validationErrorsForAlerts = From vr As ValidationResult In shifts.SelectMany(Function(ws As IWorkedShift) ws.ValidationResults) _
                                                Where vr.ShowAlert
                ' The query is deferred, so Count and the Select below each evaluate it over all
                ' the shifts' results.
                If validationErrorsForAlerts.Count > 0 Then
                    ' Messages are joined one per line, so two flagged results give a two-line
                    ' alert body.
                    Dim message As String = String.Join(Environment.NewLine, validationErrorsForAlerts.Select(Function(r) r.Message).ToArray)
                    SendAlertMessage(entity.EntityID, "Work Restriction Validation Alert", message)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The alert opens automatically, runs from today's date to seven days later, and is created by
    ''' the current or system user.
    ''' </summary>
    Private Sub SendAlertMessage(ByVal entityID As Long, ByVal subject As String, ByVal message As String)
        Dim alertUsers As List(Of String) = AlertService.GetAlertUsersByEntityId(entityID)
        Dim newAlert As New Alert
        With newAlert
            .AutoOpen = True
            .CreatedByUser = MxProfile.CurrentOrSystemUser.UserID
            .DateCreated = DateTime.Now
            .Description = message
            .Subject = subject
            .StartDate = DateTime.Now.Date
            .EndDate = .StartDate.AddDays(7)
            .Type = AlertType.Labour
            .EntityId = entityID
        End With

        ' send a new Labour alert whilst removing all previously disregarded labour alerts.
        Dim previousAlertID As Integer = AlertService.PreviousLabourAlertsNotAcknowledged(entityID)
        ' An id of 0 means no earlier unacknowledged labour alert was found, so nothing is
        ' removed.
        If previousAlertID <> 0 Then
            AlertService.RemovePreviousDisregardedLabourAlerts(previousAlertID)
        End If
        ' The alert targets the entity and is addressed to notifyWho and the store's alert users.
        AlertService.InsertAlert(newAlert, Alert.AlertTarget.Entity, 0, 0, MxProfile.CurrentOrSystemUser.UserID, 0, notifyWho, alertUsers)
    End Sub

End Class
