' Scans each online store that has a Labour zone and gathers alerts for team members who are near
' daily, seventh-day or weekly overtime limits. ProcessTask wraps the work between marking the
' task running and marking it completed. ProcessSendNotification builds one OverTimeAlert record
' per triggered rule, using CheckDailyHours for the day-based rules. RaiseAlert then groups the
' records by store and sends one notification per store, built from each record's own message
' block. No notification is sent when no records are gathered.
Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.BaseSystem
Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.BusinessObjects.Labour.Interfaces
Imports Brinofen.Services.BaseSystem
Imports Brinofen.Services.BaseSystem.Rules
Imports Brinofen.Services.Labour
Imports Brinofen.Services.Labour.Rules
Imports Brinofen.Services.Labour.Rules.Enums
Imports RENVATEC.Utilities
Imports Brinofen.Services
Imports Brinofen.BusinessObjects.AutoNotification
Imports System.Text

Public Class TaskOvertimeAlert
    Inherits Task

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Overrides Sub ProcessTask()

        Try
            ' A task that could not be marked running is left in Err by the Finally block.
            If Not SetTaskRunning() Then Exit Sub

            SetStatusMsg("Processing Overtime Alerts")

            ProcessSendNotification()


        Finally
            ' Completion is recorded even if ProcessSendNotification throws, unless the status is
            ' already Err; the exception itself still propagates.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try

    End Sub

    Private Sub ProcessSendNotification()

        ' Collects records across all stores, so RaiseAlert runs once at the end rather than once
        ' per store.
        Dim alertItems As New List(Of OverTimeAlert)

        'Get Stores
        Dim allStores As SimpleEntityList = EntityService.ListByOnlineEntityTypeID(EntityType.Store)

        For Each store In allStores

            ' Stores without a Labour zone are skipped before any pay rule lookup.
            If IsNothing(EntityZoneService.GetEntityZone(store.EntityID, "Labour")) Then
                Continue For
            End If

            Dim timeConstrint As Date

            ' The store's local "now" drives every day and window below: today's labour day, the
            ' pay cycle, open-shift end times and the remaining schedule.
            timeConstrint = EntityService.GetLocalEntityTime(store.EntityID)

            Dim pcr As Brinofen.Common.Utils.DateTimeRange
            pcr = AnalysisService.GetPayCycleForDate(store.EntityID, timeConstrint.Date)

            'Get Labour Rule Group
            Dim labourRuleGroup As PayRuleGroup = RuleService.LoadRuleGroupByEntityId(Of PayRuleGroup)(Brinofen.BusinessObjects.BaseSystem.Rules.RuleModule.Labour, store.EntityID, Nothing)

            If labourRuleGroup Is Nothing Then
                Log(String.Format("Pay Rule Group not configured for Entity: {0}", store.Entity))
                Continue For
            End If

            'Get Pay SCalegroup
            Dim paySCaleGroup As PayScaleSet = labourRuleGroup.GetDefaultPayGroup

            If paySCaleGroup Is Nothing Then
                Log(String.Format("No default Pay Scale configuration for Entity: {0}", store.Entity))

                Continue For
            End If

            ' A missing scale disables only its own check. Base/OverTime drives the daily overtime
            ' alert, Base/DoubleTime the daily double-time alert and Saturday/DoubleTime the
            ' seventh-day alert; the weekly check needs none of them.
            Dim payScale As PayScale = paySCaleGroup.PayScales.FirstOrDefault(Function(x) x.Calculated = PayScaleCategory.Base AndAlso _
                                                                                          x.LabourPayCategoryValue = LabourPayCategory.OverTime)

            Dim payScaleDouble As PayScale = paySCaleGroup.PayScales.FirstOrDefault(Function(x) x.Calculated = PayScaleCategory.Base AndAlso _
                                                                                                     x.LabourPayCategoryValue = LabourPayCategory.DoubleTime)

            Dim payScaleSaturdayDouble As PayScale = paySCaleGroup.PayScales.FirstOrDefault(Function(x) x.Calculated = PayScaleCategory.Saturday AndAlso _
                                                                                          x.LabourPayCategoryValue = LabourPayCategory.DoubleTime)

            Dim processDailyOverTime As Boolean = (payScale IsNot Nothing)

            Dim processDailyDoubleTime As Boolean = (payScaleDouble IsNot Nothing)

            Dim processDoubleTimeSeventhDay As Boolean = (payScaleSaturdayDouble IsNot Nothing)

            'Get shift for week
            Dim workedShifts As IWorkedShiftList = WorkedShiftService.GetAttendanceForLabourDayRange(store.EntityID,
                                                                                                      pcr.Start,
                                                                                                      timeConstrint.Date)

            'Check For Shifts With Not End Time
            Dim workedShiftsWithoutEndTime = workedShifts.Where(
                Function(x) x.StartTime.HasValue AndAlso x.Active).ToList()

            ' Shifts still open get the store's current local time as their end, on the loaded
            ' objects only, so they are treated as running up to now.
            For Each shift In From c In workedShiftsWithoutEndTime Where IsNothing(c.EndTime)
                shift.EndTime = EntityService.GetLocalEntityTime(shift.EntityId)
            Next

            ' Members with no active started shift in the pay cycle so far are never checked.
            If workedShiftsWithoutEndTime.Count > 0 Then

                For Each teamMember In (From l In workedShiftsWithoutEndTime Select l.Employee.SystemEmployeeId).Distinct.ToList

                    Dim localTeamMember = teamMember
                    Dim empl = EmployeeService.GetById(localTeamMember)

                    ' This member's active shifts from the pay cycle start through today. Today's
                    ' entries feed the daily checks, and all of them feed the weekly check.
                    Dim workShiftTeamMember = (From s In workedShiftsWithoutEndTime Where s.Employee.SystemEmployeeId = localTeamMember).ToList

                    Dim currentWeekDailyWorkHours As Double = 0
                    Dim currentWeekDailySheduledHours As Double = 0

                    If processDailyOverTime Or processDailyDoubleTime Or processDoubleTimeSeventhDay Then

                        ' Sums net pay hours for today's labour day only. The nullable sum is read
                        ' with Value.
                        currentWeekDailyWorkHours = (From w In workShiftTeamMember Where w.LabourDay = timeConstrint.Date Select w.NetPayHours).Sum.Value

                        ' Adds up today's planned length from shifts that carry both scheduled
                        ' times. Shifts missing either time add nothing.
                        currentWeekDailySheduledHours = (From shift In (From w In workShiftTeamMember Where w.LabourDay = timeConstrint.Date).ToList Where shift.ScheduledStartTime.HasValue AndAlso shift.ScheduledEndTime.HasValue
                                                         Select shift.ScheduledEndTime.Value.Subtract(shift.ScheduledStartTime.Value).TotalHours).Sum

                    End If

                    ' At most one daily alert is raised: double time is tested first, and overtime
                    ' only when double time did not trigger.
                    If processDailyDoubleTime AndAlso CheckDailyHours(payScaleDouble, labourRuleGroup, currentWeekDailyWorkHours) Then
                        alertItems.Add(New OverTimeAlert(empl.FullName, pcr, timeConstrint.Date, store, currentWeekDailyWorkHours, currentWeekDailySheduledHours, PayScaleCategory.Base, LabourPayCategory.DoubleTime))

                    ElseIf processDailyOverTime AndAlso CheckDailyHours(payScale, labourRuleGroup, currentWeekDailyWorkHours) Then
                        alertItems.Add(New OverTimeAlert(empl.FullName, pcr, timeConstrint.Date, store, currentWeekDailyWorkHours, currentWeekDailySheduledHours, PayScaleCategory.Base, LabourPayCategory.OverTime))
                    End If

                    'getShifts in seventh Day
                    If processDoubleTimeSeventhDay Then

                        ' The window runs from six days back through today: seven labour days.
                        Dim seventhDayShiftsWorked = (From w In WorkedShiftService.GetAttendanceForLabourDayRange(store.EntityID,
                                                                                                                  timeConstrint.Date.AddDays(-6),
                                                                                                                  timeConstrint.Date) Where w.Employee.SystemEmployeeId = localTeamMember).ToList

                        ' Counts distinct labour days in the seven-day window, so several shifts
                        ' on one day count once.
                        Dim seventhDays = (From l In seventhDayShiftsWorked Select l.LabourDay).Distinct.ToList

                        If seventhDays.Count > 0 Then
                            ' Only a member who worked every one of the seven days, today the
                            ' seventh, qualifies.
                            If seventhDays.Count = 7 Then
                                ' The seventh-day test reuses today's worked hours against the
                                ' Saturday double-time scale.
                                If CheckDailyHours(payScaleSaturdayDouble, labourRuleGroup, currentWeekDailyWorkHours) Then

                                    alertItems.Add(New OverTimeAlert(empl.FullName, pcr, timeConstrint.Date, store, currentWeekDailyWorkHours, currentWeekDailySheduledHours, PayScaleCategory.Saturday, LabourPayCategory.DoubleTime))

                                End If
                            End If
                        End If

                    End If

                    ''End 7th Day

                    Dim weeklyThreshold As Double? = paySCaleGroup.WeeklyOTThreshold
                    ' VB's / gives a fractional result, so a threshold of 90 becomes 0.9 rather
                    ' than 0.
                    Dim alertThreshold As Double = (labourRuleGroup.OvertimeAlertThreshold / 100)
                    weeklyThreshold = weeklyThreshold * alertThreshold
                    ' The scaled value is the early-warning point. Example: a weekly threshold of
                    ' 40 at 90 percent gives 36.
                    Dim weeklyThresholdValue As Double = weeklyThreshold.Value

                    ' Adds up net pay hours of the member's shifts that started on or before
                    ' today, across the pay cycle so far.
                    Dim currentWeekHoursWorked As Double = (From w In workShiftTeamMember
                                                            Where w.StartTime.Value.Date <= timeConstrint.Date
                                                            Select w.NetPayHours).Sum.Value

                    ' Below the early-warning point, no schedule lookup is made for the member.
                    If currentWeekHoursWorked >= weeklyThresholdValue Then

                        ' Fetches the member's scheduled shifts from today to the end of the pay
                        ' cycle, for projecting the rest of the week.
                        Dim scheduledHoursRemainder As List(Of ScheduledShift) = ScheduledShiftService.GetShiftsByEmployee(teamMember.Value, store.EntityID, timeConstrint.Date, pcr.End)

                        ' A shift in progress right now has its start moved to now, so only
                        ' its remaining hours count. Example: a 09:00–17:00 shift at 13:00
                        ' counts 4 hours. A shift that has already ended counts none.
                        For Each scheduledShift In From c In scheduledHoursRemainder Where c.LabourDay = timeConstrint.Date AndAlso _
                                                                       c.EndTime > timeConstrint AndAlso
                                                                       c.StartTime < timeConstrint

                            ' Adjust StartTime To Entity Time
                            scheduledShift.StartTime = timeConstrint

                        Next

                        ' Shifts that already ended count nothing. Later shifts count in full, and
                        ' in-progress shifts count only their clipped remainder.
                        Dim currentWeekHoursScheduled As Double = (From x In scheduledHoursRemainder Where x.EndTime > timeConstrint Select x.EndTime.Subtract(x.StartTime).TotalHours).Sum

                        ' The projection is compared with the full, unscaled weekly threshold, not
                        ' the early-warning value.
                        weeklyThreshold = paySCaleGroup.WeeklyOTThreshold

                        ' Example: with a threshold of 40, 37 hours worked plus 5 still scheduled
                        ' gives 42, which is over 40 and raises a weekly alert.
                        If currentWeekHoursScheduled + currentWeekHoursWorked > weeklyThreshold Then
                            alertItems.Add(New OverTimeAlert(empl.FullName, pcr, timeConstrint.Date, store, currentWeekHoursWorked, currentWeekHoursScheduled, PayScaleCategory.OverTime, LabourPayCategory.OverTime))
                        End If

                    End If

                Next

            End If
        Next

        ' When no store produced a record, no notification is sent at all.
        If alertItems.Count > 0 Then
            RaiseAlert(alertItems)
        End If

    End Sub

    ''' <summary>
    ''' Sends one notification per store ID, in order of first appearance, holding the message
    ''' blocks of all that store's records.
    ''' </summary>
    Private Shared Sub RaiseAlert(ByVal alertItems As List(Of OverTimeAlert))

        For Each entity As Integer In (From a In alertItems Select a.Entity.EntityID).Distinct.ToList
            Dim _entity As Integer = entity
            Dim entityItems = (From a In alertItems Where a.Entity.EntityID = _entity).ToList

            ' Build the list of notifications
            Dim messageBuilder = New StringBuilder()
            ' Marks the first block so only the blocks after it get a separator line.
            Dim isfirst As Boolean = True

            For Each alertItem In entityItems
                messageBuilder.Append(alertItem.BuildMessageBody(isfirst))
                isfirst = False
            Next

            ' fire the system notification
            AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotificationType.EmployeeOvertimeAlert,
                                                                         "Employee Overtime Alert Threshold Has Been Reached",
                                                                         messageBuilder.ToString(), Nothing, _entity)

        Next


    End Sub

    ''' <summary>
    ''' Holds one alert record for one member at one store. Entity is public so RaiseAlert can group
    ''' records by store ID.
    ''' </summary>
    Private Class OverTimeAlert

        Private ReadOnly _teamMember As String
        Private ReadOnly _week As Brinofen.Common.Utils.DateTimeRange
        Private ReadOnly _labourDay As DateTime
        ''' <summary>
        ''' The hour fields are Integer, so the Double hours passed in are rounded to the nearest
        ''' whole number; VB rounds halves to even, so 36.5 is stored as 36.
        ''' </summary>
        Private ReadOnly _hoursWorked As Integer
        Private ReadOnly _hoursScheduled As Integer
        Private ReadOnly _payType As PayScaleCategory
        Private ReadOnly _labourPay As LabourPayCategory

        Public ReadOnly Entity As SimpleEntity

        Public Sub New(ByVal teamMember As String, ByVal week As Brinofen.Common.Utils.DateTimeRange, ByVal labourDay As DateTime,
                       ByVal entity As SimpleEntity, ByVal hoursWorked As Integer, ByVal hoursScheduled As Integer, ByVal payType As PayScaleCategory, ByVal labourPay As LabourPayCategory)
            _teamMember = teamMember
            _week = week
            _labourDay = labourDay
            Me.Entity = entity
            _hoursWorked = hoursWorked
            _hoursScheduled = hoursScheduled
            _payType = payType
            _labourPay = labourPay
        End Sub

        ''' <summary>
        ''' Builds a text block: a header chosen by pay category, then the member, week start,
        ''' optional day, store and hours. A category matching no header branch still gets the
        ''' detail lines.
        ''' </summary>
        Public Function BuildMessageBody(first As Boolean) As String

            Dim messageTest As New System.Text.StringBuilder

            If Not first Then messageTest.AppendLine("------------------------------------------------")

            If _payType = PayScaleCategory.OverTime Then
                messageTest.AppendLine("Notice: Team Member " & _teamMember & " is Entering or has Entered Overtime Hours for the Week")
            ElseIf _payType = PayScaleCategory.Base AndAlso _labourPay = LabourPayCategory.OverTime Then
                messageTest.AppendLine("Notice: Team Member " & _teamMember & " is Entering or has Entered Overtime Hours for the Day")

            ElseIf _payType = PayScaleCategory.Base AndAlso _labourPay = LabourPayCategory.DoubleTime Then
                messageTest.AppendLine("Notice: Team Member " & _teamMember & " is Entering or has Entered Double Time Hours for the Day")

            ElseIf _payType = PayScaleCategory.Saturday Then
                messageTest.AppendLine("Notice: Team Member " & _teamMember & " is Entering or has Entered Double Time Hours on the Seventh Day")

            End If


            messageTest.AppendLine("Team Member " & _teamMember)
            messageTest.AppendLine("Payroll Week Starting As Of: " & _week.Start.ToString("MM/dd/yyyy"))

            ' Day-based alerts (Base or Saturday) show the labour day; weekly alerts show only the
            ' week start.
            If _payType = PayScaleCategory.Base OrElse _payType = PayScaleCategory.Saturday Then
                messageTest.AppendLine("Payroll Day: " & _labourDay.ToString("MM/dd/yyyy"))
            End If

            messageTest.AppendLine("Store: " & Entity.Entity.ToString)
            messageTest.AppendLine("Actual Hours Recorded: " & _hoursWorked.ToString)

            ' Weekly alerts report hours scheduled for the rest of the pay cycle. Daily alerts
            ' report today's scheduled length, labelled as a single day.
            If _payType = PayScaleCategory.OverTime Then
                messageTest.AppendLine("Scheduled Hours for Remaining Payroll Days: " & _hoursScheduled.ToString)
            Else
                messageTest.AppendLine("Scheduled Hours for Remaining Payroll Day: " & _hoursScheduled.ToString)
            End If

            Return messageTest.ToString
        End Function

    End Class

    ''' <summary>
    ''' Returns True when the day's hours reach the scale's hour limit reduced by the group's alert
    ''' percentage. The caller must pass a scale it found, since ToHours is read directly.
    ''' </summary>
    Private Shared Function CheckDailyHours(payScale As PayScale,
                                            ruleGroup As PayRuleGroup,
                                            dailyWorkedHours As Double) As Boolean

        ' Example: ToHours of 8 with a 75 percent alert threshold gives 6 hours.
        Dim dailyThreshold As Decimal = payScale.ToHours * (ruleGroup.OvertimeAlertThreshold / 100)

        ' Reaching the threshold exactly counts, so 6.0 worked hours against 6 returns True.
        Return (dailyWorkedHours >= dailyThreshold)
    End Function

End Class
