''' <summary>Labour pay, labour and overtime alerts, rosters, work orders, multi-tasks.</summary>
Public Class LabourTests
    Implements IClassFixture(Of MailServer)
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' The MailServer is an xUnit class fixture, so one server and one maildir serve every test in
    ''' the class.
    ''' </summary>
    Private ReadOnly Mail As MailServer
    ''' <summary>
    ''' Ten hex digits are appended to names and mail addresses, so this instance's rows and
    ''' messages can be picked out of the shared database and mailbox.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 10)

    Public Sub New(ByVal mail As MailServer)
        Me.Mail = mail
    End Sub

    Private Function Address(ByVal who As String) As String
        Return who & Id & "@example.test"
    End Function

    ''' <summary>Schedules the tasks' first now and runs one Server Manager pass over them all.</summary>
    Private Function Run(ByVal settings() As String, ByVal ParamArray tasks() As XElement) As String
        ' Settings are passed as alternating name/value strings. First comes AutoStart for the
        ' first task's Key, then SMTP aimed at the fixture's port on loopback, then the caller's
        ' own pairs.
        UseSettings({"AutoStart" & tasks(0).@Key, "True", "SmtpServer", "127.0.0.1", "SmtpPort", CStr(Mail.Port)}.Concat(settings).ToArray())
        ' Only the first task is scheduled, looked up by the value of its first Arg. Any other
        ' task elements run in the same pass, and in the multi-task test the steps are children of
        ' that first element.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", tasks(0).<Arg>.First().Value)
        Dim output As New StringWriter(), console = System.Console.Out
        ' Console output is captured while the Server Manager runs, so a non-zero exit code fails
        ' the test with its log as the message.
        System.Console.SetOut(output)
        Try
            Dim code = RunServerManager(Folder, tasks)
            ' Restoring the console before the assertion lets xUnit report normally. The Finally
            ' restores it again if RunServerManager throws.
            System.Console.SetOut(console)
            Assert.True(code = 0, output.ToString())
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString()
    End Function

    ''' <summary>An online store in the Labour zone whose notices of the types go to Address("store").</summary>
    Private Function NewStore(ByVal ParamArray noticeTypes() As Integer) As Integer
        ' Creates a type 4 online store whose contact mail is Address("contact"). Every store made
        ' in one test shares this name and these addresses, so tests tell stores apart by which
        ' mails arrive.
        Dim store = CInt(Scalar("INSERT INTO tbEntity (Entity, EntityTypeID, Online, Contact_Email) VALUES (@p0, 4, true, @p1) RETURNING EntityID", "Store " & Id, Address("contact")))
        ' The Labour zone is created once and then shared, and min(ZoneID) picks one when several
        ' exist.
        Scalar("INSERT INTO tbZone (Zone) SELECT 'Labour' WHERE NOT EXISTS (SELECT 1 FROM tbZone WHERE Zone = 'Labour')")
        Scalar("INSERT INTO tbEntityZone (EntityID, ZoneID) SELECT @p0, min(ZoneID) FROM tbZone WHERE Zone = 'Labour'", store)
        For Each type In noticeTypes
            Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (@p0, @p1, @p2)", type, store, Address("store"))
        Next
        Return store
    End Function

    Private Function NewEmployee(ByVal name As String, Optional ByVal managerJob As Boolean = False) As Integer
        Dim employee = CInt(Scalar("INSERT INTO tbEmployee (FirstName, LastName, PayRate) VALUES (@p0, @p1, 20) RETURNING EmployeeID", name, Id))
        ' Gives the employee whichever job excludes pay. If no such job exists, the select yields
        ' nothing and the employee gets no job.
        If managerJob Then Scalar("INSERT INTO tbEmployeeJob (EmployeeID, LabourJobID) SELECT @p0, LabourJobID FROM tbLabourJob WHERE ExcludePay LIMIT 1", employee)
        Return employee
    End Function

    ''' <summary>A shift on today's labour day that started hours ago and ended endedAgo hours ago (Nothing: still open).</summary>
    Private Sub NewShift(ByVal store As Integer, ByVal employee As Integer, ByVal hours As Double, ByVal endedAgo As Integer?)
        ' StartTime is now minus hours and EndTime is now minus endedAgo hours. A Nothing endedAgo
        ' binds NULL, which makes make_interval, and so EndTime, NULL: an open shift. For example,
        ' hours 10.4 with endedAgo 0 gives a closed shift of 10 h 24 min.
        Scalar("INSERT INTO tbWorkedShift (EntityID, SystemEmployeeID, LabourDay, StartTime, EndTime) VALUES (@p0, @p1, current_date, localtimestamp - @p2 * interval '1 hour', localtimestamp - make_interval(hours => @p3))",
               store, employee, hours, If(endedAgo, CObj(DBNull.Value)))
    End Sub

    Private Sub Rules(ByVal store As Integer, ByVal maxShiftMinutes As Integer?, ByVal alertPercent As Integer?)
        ' A Nothing max shift or alert percent stores NULL, leaving that rule unset. The weekly
        ' overtime threshold is always 40.
        Scalar("INSERT INTO tbLabourRule (EntityID, MaxShiftLength, OvertimeAlertThreshold, WeeklyOTThreshold) VALUES (@p0, @p1, @p2, 40)", store, maxShiftMinutes, alertPercent)
        ' Two calculated scales: category 2 runs up to 8 hours at 1.5 times pay, and category 3
        ' runs up to 12 hours at twice pay.
        Scalar("INSERT INTO tbPayScale (EntityID, Calculated, LabourPayCategory, ToHours, Rate) VALUES (@p0, 1, 2, 8, 1.5), (@p0, 1, 3, 12, 2)", store)
    End Sub

    <Fact>
    Public Sub ProcessLabourAllocatesTheDaysHoursToThePayScalesAndSavesTheStoreIdle()
        Dim store = NewStore(), employee = NewEmployee("Pat")
        Rules(store, Nothing, 90)
        NewShift(store, employee, 13, 0)
        ' A store trading round the clock, its day ending a minute short of this time tomorrow, is still open.
        Dim open = NewStore()
        ' Pay is processed only after this store closes, and its day ends almost 24 hours from
        ' now, so its pay must not be allocated yet.
        Scalar("INSERT INTO tbConfiguration (ConfigurationKey, EntityID, Value) VALUES ('Store_ProcessPayAfterEntityCloses', @p0, '1')", open)
        Scalar("INSERT INTO tbMXDay (EntityID, CalendarDay, StartTime, EndTime) VALUES (@p0, current_date, current_date, localtimestamp + interval '23 hours 59 minutes')", open)
        NewShift(open, NewEmployee("Late"), 5, 0)
        ' A store whose shift is of an employee no longer on file fails.
        Dim failing = NewStore(), gone = NewEmployee("Gone")
        ' Deleting the employee leaves a shift that points at no one, which is the failing case.
        Scalar("DELETE FROM tbEmployee WHERE EmployeeID = @p0", gone)
        NewShift(failing, gone, 5, 0)

        Run({}, TaskElement("TaskProcessLabour", "LabourProcess", "ProcessLabour" & Id, ""))

        ' The 13-hour shift at rate 20 splits into three parts. The first 8 h give 8 × 20 = 160 in
        ' category 1. Hours 8 to 12 give 4 × 20 × 1.5 = 120 in category 2. The last hour gives 1 ×
        ' 20 × 2 = 40 in category 3.
        Assert.Equal("1:8.00:160.00 2:4.00:120.00 3:1.00:40.00", Scalar("SELECT string_agg(LabourPayCategory || ':' || Hours || ':' || Amount, ' ' ORDER BY LabourPayCategory) FROM tbLabourPayAllocation WHERE EntityID = @p0", store))
        Assert.Equal(True, Scalar("SELECT PayAllocationStatus = 0 AND ProcessTime::date = current_date FROM tbLabourPayAllocationStatus WHERE EntityID = @p0", store))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM tbLabourPayAllocation WHERE EntityID = @p0", open)))
        ' The store whose employee is missing still gets a status row of 0. Run's exit code check
        ' shows that one store's failure does not stop the pass.
        Assert.Equal(0, CInt(Scalar("SELECT PayAllocationStatus FROM tbLabourPayAllocationStatus WHERE EntityID = @p0", failing)))
    End Sub

    <Fact>
    Public Sub OvertimeAlertMailsAMemberPastTheDailyAlertLevelOnly()
        ' Notice type 23 sends this store's notices to Address("store"), which is where the alert
        ' is read below.
        Dim store = NewStore(23), longer = NewEmployee("Long"), week = NewEmployee("Week")
        Rules(store, Nothing, 90)
        Scalar("INSERT INTO tbPayScale (EntityID, Calculated, LabourPayCategory, ToHours, Rate) VALUES (@p0, 2, 3, 8, 2)", store)
        ' Long's shift is still open after 8 hours and is expected to be reported against the 90
        ' percent alert level, while Short's 3 open hours are not.
        NewShift(store, longer, 8, Nothing)
        ' Long also worked six days ago only: today is no seventh day in a row.
        Scalar("INSERT INTO tbWorkedShift (EntityID, SystemEmployeeID, LabourDay, StartTime, EndTime) VALUES (@p0, @p1, current_date - 6, current_date - 6 + time '09:00', current_date - 6 + time '17:00')", store, longer)
        NewShift(store, NewEmployee("Short"), 3, Nothing)
        ' Week's 37 hours and a scheduled shift that ended an hour ago stay within the 40 of the week.
        NewShift(store, week, 37, 0)
        Scalar("INSERT INTO tbScheduledShift (EntityID, SystemEmployeeID, LabourDay, StartTime, EndTime) VALUES (@p0, @p1, current_date, localtimestamp - interval '5 hours', localtimestamp - interval '1 hour')", store, week)

        Run({}, TaskElement("TaskOvertimeAlert", "OvertimeAlert", "OvertimeAlert" & Id))

        ' Single means exactly one mail reached the store address. The checks below show it names
        ' Long's daily overtime and neither the seventh-day nor the weekly case.
        Dim sent = Mail.MailsTo(Address("store")).Single()
        Assert.Contains("Team Member Long " & Id & " is Entering or has Entered Overtime Hours for the Day", sent)
        Assert.DoesNotContain("Short", sent)
        Assert.DoesNotContain("Seventh Day", sent)
        Assert.DoesNotContain("for the Week", sent)
    End Sub

    <Fact>
    Public Sub ComplianceAlertMailsShiftsPastTheLongestShiftWithTheManagersOnDuty()
        ' Creates a pay-excluded Manager job only when none exists, so NewEmployee's managerJob
        ' flag has a job to assign.
        Scalar("INSERT INTO tbLabourJob (LabourJob, ExcludePay) SELECT 'Manager', true WHERE NOT EXISTS (SELECT 1 FROM tbLabourJob WHERE ExcludePay)")
        Dim store = NewStore(22)
        ' 600 minutes is a 10-hour longest shift. Tired's 12 hours and Over's 10.4 hours (624
        ' minutes) exceed it, and Fine's 9 hours do not.
        Rules(store, 600, Nothing)
        NewShift(store, NewEmployee("Tired"), 12, 0)
        NewShift(store, NewEmployee("Fine"), 9, 0)
        NewShift(store, NewEmployee("Over"), 10.4, 0)
        ' Boss holds the manager job and is still on shift, so the mail lists Boss as the manager
        ' on duty.
        NewShift(store, NewEmployee("Boss", True), 5, Nothing)

        Run({}, TaskElement("TaskLabourComplianceAlert", "LabourComplianceAlert", "LabourCompliance" & Id))

        Dim sent = Mail.MailsTo(Address("store")).Single()
        Assert.Contains("Team Member: Tired " & Id, sent)
        Assert.Contains("Team Member: Over " & Id, sent)
        Assert.Contains("Manager(s): Boss " & Id, sent)
        Assert.DoesNotContain("Fine", sent)
    End Sub

    <Fact>
    Public Sub SchedulerCheckMailsOnlyStoresWithoutAConfirmedNextRoster()
        ' Both stores route notice type 26 to the same Address("store"), so the single mail
        ' expected below has to come from the unconfirmed store.
        Dim open = NewStore(26), confirmed = NewStore(26)
        ' A confirmed roster starting seven days after the start of the pay cycle that holds now
        ' gives this store its confirmed next roster.
        Scalar("INSERT INTO tbResourceSchedule (EntityID, StartDate, Confirmed) SELECT @p0, ""StartDate"" + interval '7 days', true FROM qryRENVATECLabour_GetPayCycleForDate(@p0, localtimestamp)", confirmed)

        Run({"AutoStartTaskLabourSchedulerConfirmedCheck", "True"}, TaskElement("TaskLabourSchedulerConfirmedCheck", "LabourSchedulerConfirmedCheck", "ScheduleCheck" & Id, Folder, Folder, "False"))

        Dim mails = Mail.MailsTo(Address("store"))
        ' Only one mail with this subject may be among those sent to the shared address.
        Assert.Single(mails, Function(m) m.Contains("Subject: Labour schedule not confirmed"))
    End Sub

    ''' <summary>A work order of a new asset of the store, logged days ago; returns its ID.</summary>
    Private Function NewWorkOrder(ByVal store As Integer, ByVal days As Integer, ByVal problem As String) As Integer
        Dim asset = CInt(Scalar("INSERT INTO tbAsset (EntityID, UserID, Asset) VALUES (@p0, 1, 'Fryer') RETURNING AssetID", store))
        ' The order's LoggedDate is the given number of days before now, which is what the age
        ' thresholds are measured against.
        Return CInt(Scalar("INSERT INTO tbAssetWorkOrder (AssetID, ProblemDescription, LoggedDate) VALUES (@p0, @p1, localtimestamp - make_interval(days => @p2)) RETURNING AssetWorkOrderID", asset, problem, days))
    End Function

    <Fact>
    Public Sub UnapprovedWorkOrdersPastTheAreaManagerPeriodAreMailedToTheStore()
        Dim store = NewStore(24)
        NewWorkOrder(store, 5, "Fryer <cold>")
        NewWorkOrder(store, 1, "Light out")

        ' Under the settings "4,7,12" the five-day-old order is expected to be mailed and the
        ' one-day-old order is not.
        Run({"WorkOrderTaskSettings", "4,7,12"}, TaskElement("TaskUnapprovedWorkOrderLevel1Alerts", "UnapprovedWorkOrderLevel1", "WorkOrderLevel1" & Id, ""))

        ' The mail goes to the store's contact address, since this test registers no notice
        ' recipients.
        Dim sent = Mail.MailsTo(Address("contact")).Single()
        ' The problem text arrives HTML-escaped inside an HTML mail.
        Assert.Contains("Fryer &lt;cold&gt;", sent)
        Assert.Contains("Content-Type: text/html", sent)
        Assert.DoesNotContain("Light out", sent)
    End Sub

    <Fact>
    Public Sub MultiTaskRunsItsStepsInSequenceAndAutoApprovalClosesOldWorkOrders()
        ' The two orders are 13 and 5 days old, which fall on either side of the auto-approval age
        ' under the "4,7,12" settings.
        Dim store = NewStore(), old = NewWorkOrder(store, 13, "Old"), recent = NewWorkOrder(store, 5, "Recent")
        Dim first = "Approve" & Id, second = "ApproveAgain" & Id
        Scalar("INSERT INTO tbMultiTask (Name) VALUES (@p0)", "Multi" & Id)
        ' Step 2 names a task that is not in the multi-task: it is passed over.
        Scalar("INSERT INTO tbMultiTaskStep (MultiTaskID, Sequence, TaskNameId) SELECT m.MultiTaskID, s.n, (SELECT ""TaskNameId"" FROM qryRENVATECTask_GetTask(s.name)) FROM tbMultiTask m, (VALUES (1, @p1), (2, @p3), (3, @p2)) s(n, name) WHERE m.Name = @p0",
               "Multi" & Id, first, second, "Elsewhere" & Id)

        Dim multi = TaskElement("TaskProcessMulti", "Multi", "Multi" & Id, "Multi" & Id, "", "True")
        ' The children are added second then first, so the order of execution checked below
        ' follows the step sequence, not the element order.
        multi.Add(TaskElement("TaskWorkOrderAutoAproval", "WorkOrderAutoApproval", second, ""), TaskElement("TaskWorkOrderAutoAproval", "WorkOrderAutoApproval", first, ""))
        Run({"WorkOrderTaskSettings", "4,7,12"}, multi)

        ' The 13-day-old order becomes AutoApproved and the 5-day-old order stays Logged.
        Assert.Equal("AutoApproved Logged", Scalar("SELECT string_agg(Status, ' ' ORDER BY AssetWorkOrderID) FROM tbAssetWorkOrder WHERE AssetWorkOrderID IN (@p0, @p1)", old, recent))
        ' first's LastRunTime being earlier than second's shows that the steps ran in sequence
        ' order.
        Assert.Equal(True, Scalar("SELECT a.LastRunTime < b.LastRunTime FROM tbTaskSchedule a, tbTaskSchedule b, tbTask ta, tbTask tb WHERE a.TaskNameId = ta.TaskNameId AND ta.TaskName = @p0 AND b.TaskNameId = tb.TaskNameId AND tb.TaskName = @p1", first, second))
    End Sub
End Class
