' Two background tasks share one pattern: ProcessTask runs only when SetTaskRunning succeeds, and
' the Finally block marks the task completed unless its status is Err. TaskProcessMulti runs the
' steps of a MultiTask in Sequence order, finds each step's task by NameId in a supplied lookup
' list and runs it on the current call, checking for cancellation between steps.
' TaskLabourComplianceAlert walks every entity, loads that entity's attendance for its current
' labour day and flags shifts longer than its shift-length rule, measuring open shifts up to the
' entity's local time. Flagged shifts become alerts carrying the names of other attending
' employees who hold an ExcludePay job, and the alerts are sent as one plain-text notification per
' entity.
Imports Brinofen.Common
Imports Brinofen.Data
Imports Brinofen.Polling
Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.Ordering
Imports Brinofen.BusinessObjects.Order_Pattern
Imports Brinofen.BusinessObjects.ProductionPlanning
Imports Brinofen.Polling.Pattern
Imports Brinofen.Services
Imports Brinofen.Services.Interfaces
Imports RENVATEC.Tasks
Imports RENVATEC.Utilities
Imports System.Data.SqlClient
Imports RENVATEC.POS

Public Class TaskProcessMulti
    Inherits Task

    ''' <summary>
    ''' Step definitions to run; when Nothing, ProcessMultiTasks does nothing and the task simply
    ''' completes.
    ''' </summary>
    Private _multiTask As MultiTask
    ''' <summary>
    ''' Pool of runnable tasks searched by NameId. Cancel calls ForEach on it, so it must be set
    ''' before Cancel is called, and before running if the MultiTask has steps.
    ''' </summary>
    Private _taskLookUp As List(Of Task)

    Public Sub New()
        Me.RunAsync = True
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
        Me.RunAsync = True
    End Sub
    ''' <summary>
    ''' autoStart is stored as AutoMode.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal multiTask As MultiTask, ByVal taskLookUp As List(Of Task), ByVal autoStart As Boolean)
        MyBase.New(Name)
        _multiTask = multiTask
        _taskLookUp = taskLookUp
        Me.AutoMode = autoStart
        RunAsync = True
    End Sub

    Public Property MultiTask() As MultiTask
        Get
            Return _multiTask
        End Get
        Set(ByVal value As MultiTask)
            _multiTask = value
        End Set
    End Property

    Public Property TaskLookUp() As List(Of Task)
        Get
            Return _taskLookUp
        End Get
        Set(ByVal value As List(Of Task))
            _taskLookUp = value
        End Set
    End Property

    ''' <summary>
    ''' If a step throws, the Finally block still runs and marks completion unless the status is
    ''' Err, and the exception then propagates to the caller.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        Try
            ' A task that was not started is left in Err by the Finally block.
            If Not SetTaskRunning() Then Return

            Me.SetStatusMsg("Starting...")

            Me.ProcessMultiTasks()

        Finally
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try

    End Sub

    Private Sub ProcessMultiTasks()
        If _multiTask IsNot Nothing Then
            If _multiTask.Steps.Count > 0 Then
                ' OrderBy is stable, so steps with equal Sequence run in list order. Cancellation
                ' is checked only before each step starts.
                For Each mt In _multiTask.Steps.OrderBy(Function(x) x.Sequence)
                    If Me.Cancelled Then
                        Return
                    Else
                        Me.SetStatusMsg("Task " & mt.TaskDescription)
                        Dim currentTaskNameId As Integer = mt.TaskNameId
                        ' Steps are matched to tasks by NameId, and the first match is used; a step
                        ' with no task in the lookup is passed over.
                        Dim task As Task = _taskLookUp.Where(Function(x) x.NameId = currentTaskNameId).FirstOrDefault
                        ' The child's own ProcessTask runs synchronously here, so the next step
                        ' waits for it. A task named by several steps runs once per step.
                        If task IsNot Nothing Then task.ProcessTask()
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The base cancel sets the flag the step loop checks. Every task in the lookup is also
    ''' cancelled, whether or not a step names it, and the result is always True.
    ''' </summary>
    Public Overrides Function Cancel() As Object
        MyBase.Cancel()
        _taskLookUp.ForEach(Sub(a) a.Cancel())
        Return True
    End Function
End Class

Public Class TaskLabourComplianceAlert
    Inherits Task
    Private Class LabourComplianceAlert
        Public TeamMember As String, ShiftDate As Date, EntityID As Integer, ShiftHours As Brinofen.Common.Utils.DateTimeRange, Managers As String()

        ''' <summary>
        ''' TotalHours is a Double, and returning it as Integer rounds it, so a 12h20m shift reports
        ''' 12 even though it was flagged against a 12-hour limit.
        ''' </summary>
        Public ReadOnly Property TotalHours() As Integer
            Get
                Return ShiftHours.End.Subtract(ShiftHours.Start).TotalHours
            End Get
        End Property

        Public Sub New(ByVal teamMember As String, ByVal shiftDate As Date, ByVal shiftHours As Brinofen.Common.Utils.DateTimeRange, ByVal EntityID As Integer, ByVal managers As String())
            Me.TeamMember = teamMember
            Me.ShiftDate = shiftDate
            Me.EntityID = EntityID
            Me.ShiftHours = shiftHours
            Me.Managers = managers
        End Sub
    End Class

    ''' <summary>
    ''' The options argument is not stored, and the base class's parameterless constructor runs.
    ''' </summary>
    Public Sub New(ByVal options As WorkOrderTaskOptions)
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' <summary>
    ''' Resolved from the container on every access, which here means once per entity.
    ''' </summary>
    Private Shared ReadOnly Property LabourDayService() As Interfaces.Labour.ILabourDayService
        Get
            Return Brinofen.Common.IoC.Resolve(Of Interfaces.Labour.ILabourDayService)()
        End Get
    End Property

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Return

            ' RENVATEC-10860 Call process.   Send notifcations
            SetStatusMsg("Processing Overtime Alerts")
            ProcessSendNotification(Brinofen.BusinessObjects.AutoNotification.AutoNotificationType.LabourComplianceAlert)

        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Alerts from all entities are collected first and sent together at the end, so nothing is
    ''' sent if an entity throws part way through.
    ''' </summary>
    Private Sub ProcessSendNotification(NotificationType As Brinofen.BusinessObjects.AutoNotification.AutoNotificationType)
        ' Create the list of alerts
        Dim AlertItems As New List(Of LabourComplianceAlert)
        ' Loop through the entities.  See if they have a compliance rule.
        Dim entities As New SimpleEntityList(EntityService.ListAll.Tables(0))
        For Each _Entity In entities
            ' Check compliance and add to alert list
            ' Is there an entity rule, Which one? What is the definition?
            'auto notification has to goto the entity local time.
            Dim _EntityTime As Date = EntityService.GetLocalEntityTime(_Entity.EntityId)
            Dim LabourDay = LabourDayService.GetLabourDayForCalendarDay(_Entity.EntityId, _EntityTime)
            Dim ShiftList = Brinofen.Services.Labour.WorkedShiftService.GetAttendanceForDay(_Entity.EntityId, LabourDay.Date)
            If ShiftList.Count > 0 Then
                ' The rule group is loaded only for entities with attendance. A missing group, or
                ' a MaxShiftLength of zero or less, disables the check for that entity.
                Dim sl As Brinofen.Services.Labour.Rules.ShiftLengthRuleGroup = Brinofen.Services.BaseSystem.Rules.RuleService.LoadRuleGroupByEntityId(Of Brinofen.Services.Labour.Rules.ShiftLengthRuleGroup)(Brinofen.BusinessObjects.BaseSystem.Rules.RuleModule.Labour, _Entity.EntityId, Nothing)
                If Not IsNothing(sl) Then
                    'rule exists, if there is no end time for labour put the current time, then if the start time.subtract the entity time is greater than the 
                    'max labour length then add an alert. 
                    'Labour compliance alert has to be emailed by the entity local time.
                    If sl.MaxShiftLength > 0 Then
                        ' The limit in hours, with its minutes: 750 becomes 12.5.
                        Dim maxShiftLength As Double = sl.MaxShiftLength / 60
                        For Id As Integer = 0 To ShiftList.Count - 1
                            If Not IsNothing(ShiftList(Id).EndTime) Then
                                ' The hours are compared unrounded, so with a 12-hour limit
                                ' 12h20m (12.33) alerts.
                                If Convert.ToDateTime(ShiftList(Id).EndTime).Subtract(Convert.ToDateTime(ShiftList(Id).StartTime)).TotalHours > maxShiftLength Then
                                    AddAlert(ShiftList(Id), _Entity.EntityId, AlertItems)
                                End If

                            Else
                                ' For an open shift, the end is taken as the current local time of
                                ' the shift's own entity. For example, a start at 06:00 with a
                                ' local time of 19:00 gives 13 hours, which alerts against a
                                ' 12-hour limit.
                                Dim dr As Date = EntityService.GetLocalEntityTime(ShiftList(Id).EntityId.Value)
                                If dr.Subtract(ShiftList(Id).StartTime.Value).TotalHours > maxShiftLength Then
                                    ' Writing the end back onto the shift lets AddAlert build the
                                    ' period from EndTime.Value.
                                    ShiftList(Id).EndTime = dr
                                    AddAlert(ShiftList(Id), _Entity.EntityId, AlertItems)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' No notification is sent when no shift exceeded its limit.
        If AlertItems.Count > 0 Then
            RaiseAlert(AlertItems)
        End If


    End Sub

    ''' <summary>
    ''' Attendance is loaded again for the labour day. Each other distinct employee is fetched once
    ''' and counted as a manager when any of their jobs has LabourJob.ExcludePay. Names are listed
    ''' in the order each employee first appears in the attendance.
    ''' </summary>
    Private Function GetEmployeeManagers(ByVal employeeId As Long, ByVal entityId As Integer, labourDay As DateTime) As List(Of String)
        Dim shiftList = Brinofen.Services.Labour.WorkedShiftService.GetAttendanceForDay(entityId, labourDay)
        ' make distinct employees because we'll come across multiple jobs
        Dim uniq = shiftList.Select(Function(l) l.Employee.SystemEmployeeId).Distinct.ToList
        Dim managers As New List(Of String)
        For Id = 0 To uniq.Count - 1
            If Not uniq(Id) = employeeId Then
                Dim emp As Brinofen.BusinessObjects.Labour.Employee = Brinofen.Services.Labour.EmployeeService.GetById(uniq(Id))
                'does that user have a manager job, if hourly they wont be managers. 
                If emp.Jobs.Where(Function(x) x.LabourJob.ExcludePay).ToList.Count > 0 Then
                    managers.Add(emp.FullName)
                End If
            End If
        Next
        Return managers
    End Function

    ''' <summary>
    ''' The shift must have both StartTime and EndTime set. The alert is grouped under the entityId
    ''' passed in, while the manager search uses the shift's own EntityId.
    ''' </summary>
    Private Sub AddAlert(ByVal shift As Brinofen.BusinessObjects.Labour.IWorkedShift, ByVal entityId As Integer, ByRef alertItems As List(Of LabourComplianceAlert))
        Dim member As Brinofen.BusinessObjects.Labour.Employee = Brinofen.Services.Labour.EmployeeService.GetById(shift.SystemEmployeeId)
        Dim period As New Brinofen.Common.Utils.DateTimeRange(shift.StartTime.Value, shift.EndTime.Value)


        ' find other managers in the area
        Dim Managers = GetEmployeeManagers(shift.SystemEmployeeId.Value, CInt(shift.EntityId.Value), shift.LabourDay)

        alertItems.Add(New LabourComplianceAlert(member.FullName, shift.LabourDay, period, entityId, Managers.ToArray))
    End Sub

    Private Sub RaiseAlert(ByVal alertItems As List(Of LabourComplianceAlert))
        Dim subject As String = "Employee maximum shift length has been exceeded"
        ' Distinct entity ids in order of first appearance, giving one notification for each
        ' entity that has alerts.
        Dim entities = alertItems.Select(Function(a) a.EntityID).Distinct.ToList
        Dim Id As Integer
        For Id = 0 To entities.Count - 1
            Dim currentEntity As Integer = entities(Id)
            Dim InEntityAlerts As List(Of LabourComplianceAlert) = alertItems.Where(Function(x) x.EntityID = currentEntity).ToList
            Dim body As String = BuildEmailBody(InEntityAlerts)
            ' Each entity gets the same subject, with a body listing only that entity's alerts.
            ' The entity id is widened to Int64 for the call.
            AutoNotificationService.SendAutoNotificationByNoticeType(Brinofen.BusinessObjects.AutoNotification.AutoNotificationType.LabourComplianceAlert, subject, body, Int64.MinValue, CType(entities(Id), Int64))
        Next
    End Sub

    ''' <summary>
    ''' Each alert block starts with a newline, and blocks after the first are preceded by a dashed
    ''' separator. Dates use MM/dd/yyyy and clock times use the 12-hour hh:mm tt form, for example
    ''' "Clock In: 06:00 AM   Clock Out: 07:00 PM".
    ''' </summary>
    Private Function BuildEmailBody(ByVal alertItems As List(Of LabourComplianceAlert)) As String
        Dim sb = New Text.StringBuilder()

        For i = 0 To alertItems.Count - 1
            Dim item As String = ""
            If i > 0 Then
                item &= Environment.NewLine & "------------------------------------------------"
            End If
            item &= System.Environment.NewLine & "Team Member: " + alertItems(i).TeamMember
            item &= System.Environment.NewLine & "Date: " + alertItems(i).ShiftDate.ToString("MM/dd/yyyy")
            item &= System.Environment.NewLine & "Clock In: " & alertItems(i).ShiftHours.Start.ToString("hh:mm tt") & "   Clock Out: " & alertItems(i).ShiftHours.End.ToString("hh:mm tt")
            item &= System.Environment.NewLine & "Total Hours: " & alertItems(i).TotalHours.ToString
            item &= Environment.NewLine & "Manager(s): "
            For j = 0 To alertItems(i).Managers.Length - 1
                item &= alertItems(i).Managers(j) & ", "
            Next
            ' Strips the separator after the last manager name. With no managers, the line ends in
            ' "Manager(s): ", which does not match, so it is left as it is.
            If item.EndsWith(", ") Then item = item.Substring(0, item.Length - 2)
            sb.Append(item)
        Next
        Return sb.ToString
    End Function

End Class
