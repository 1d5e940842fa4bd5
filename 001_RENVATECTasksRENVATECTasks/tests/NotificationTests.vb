Imports System.Net.Sockets
Imports Brinofen.BusinessObjects

''' <summary>A loopback SMTP server (Debian's python3-aiosmtpd) keeping each message in a maildir.</summary>
Public Class MailServer
    Implements IDisposable
    ''' <summary>
    ''' Chosen once at construction; Run hands it to the tasks as SmtpPort.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' aiosmtpd's Mailbox handler writes each delivered message as its own file under this fresh
    ''' folder.
    ''' </summary>
    Private ReadOnly Maildir As String = Path.Combine(NewFolder(), "mail")
    Private ReadOnly Server As Process

    Public Sub New()
        ' Binding port 0 lets the operating system pick a free loopback port, which is then
        ' released for the SMTP server to take.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' Starts the Python aiosmtpd module listening on that loopback port, with its Mailbox
        ' handler writing into Maildir.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{Port} -c aiosmtpd.handlers.Mailbox {Maildir}") With {.UseShellExecute = False})
        ' Polls up to 100 times, 100 ms apart (about 10 seconds), until a TCP connect succeeds. If
        ' it never does, the loop ends without raising.
        For i = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>The messages (headers and body) sent to the address.</summary>
    Public Function MailsTo(ByVal address As String) As List(Of String)
        Dim folder = Path.Combine(Maildir, "new")
        ' The "new" folder appears only after the first delivery, so before that every address has
        ' an empty list.
        If Not Directory.Exists(folder) Then Return New List(Of String)
        ' A plain substring match over each whole file, headers and body alike, so an address
        ' anywhere in a message counts as a match.
        Return Directory.GetFiles(folder).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(address)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the server process; the maildir stays on disk.
        Server.Kill()
    End Sub
End Class

''' <summary>Monitor alarms, report portal accounts, lease and contract reminders, labour alerts.</summary>
Public Class NotificationTests
    Implements IClassFixture(Of MailServer)
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Mail As MailServer
    ''' <summary>
    ''' Ten hex digits are appended to entity names and mail addresses, so this instance's rows and
    ''' mails can be picked out of the shared database and maildir.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 10)

    Public Sub New(ByVal mail As MailServer)
        Me.Mail = mail
    End Sub

    Private Function Address(ByVal who As String) As String
        Return who & Id & "@example.test"
    End Function

    ''' <summary>Uses the settings, schedules the task now and runs one pass of the Server Manager; returns its output.</summary>
    Private Function Run(ByVal task As XElement, ByVal ParamArray settings() As String) As String
        ' Settings are alternating name/value strings: AutoStart for the task's Key, SMTP on the
        ' fixture's loopback port, then the caller's pairs, which Run takes as a ParamArray.
        UseSettings({"AutoStart" & task.@Key, "True", "SmtpServer", "127.0.0.1", "SmtpPort", CStr(Mail.Port)}.Concat(settings).ToArray())
        ' EXCEPT adds a schedule row only when the task has none yet, so a second Run of the same
        ' task reuses its row. The update below then makes it due now.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId) SELECT ""TaskNameId"" FROM qryRENVATECTask_GetTask(@p0) EXCEPT SELECT TaskNameId FROM tbTaskSchedule", task.<Arg>.First().Value)
        Scalar("UPDATE tbTaskSchedule SET NextStart = now() WHERE TaskNameId = (SELECT TaskNameId FROM tbTask WHERE TaskName = @p0)", task.<Arg>.First().Value)
        Dim output As New StringWriter(), console = System.Console.Out
        ' Output is captured so a non-zero exit code fails the test with the log as its message,
        ' and so tests can search the returned text.
        System.Console.SetOut(output)
        Try
            Dim code = RunServerManager(Folder, task)
            System.Console.SetOut(console)
            Assert.True(code = 0, output.ToString())
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString()
    End Function

    Private Function NewEntity(ByVal type As Integer) As Integer
        ' Every entity made in one test shares the name "Store " plus Id, which the mail subjects
        ' and the summary assertion search for.
        Return CInt(Scalar("INSERT INTO tbEntity (Entity, EntityTypeID) VALUES (@p0, @p1) RETURNING EntityID", "Store " & Id, type))
    End Function

    <Fact>
    Public Sub AutoNotificationMailsTheAlarmsOfTheirNoticeTypeOnceAWhileAndTheSummary()
        NewEntity(1)
        Dim store = NewEntity(4), taskMonitor = "Task - T" & Id
        ' The site name is what starts the subject of the Awake alarm mail.
        Scalar("INSERT INTO tbSiteIdentity (EntityID, SiteName, SiteShortName) VALUES (@p0, @p1, 'S')", store, "Site" & Id)
        ' Each "Source|MonitorName" pair is deleted and recreated with a warning at 10, an error
        ' at 60 and a one-hour repeat for both, so thresholds left by earlier runs cannot leak in.
        For Each monitor In {"LiveLink|Awake", "Polling|Latest Data", "ServerManager|" & taskMonitor}
            Scalar("DELETE FROM tbMonitor WHERE Source = @p0 AND MonitorName = @p1;
                    INSERT INTO tbMonitor (Source, MonitorName, WarningMaxThreshold, ErrorMaxThreshold, WarningRepeatHours, ErrorRepeatHours) VALUES (@p0, @p1, 10, 60, 1, 1)", monitor.Split("|"c)(0), monitor.Split("|"c)(1))
        Next
        ' The Polling alarm is already active and has never been sent.
        Scalar("INSERT INTO tbEntityMonitor (EntityID, ServiceType, ServiceFunction, AlarmActive) VALUES (@p0, 'Polling', 'Latest Data', 1)", store)
        ' The latest Awake reading, 30 minutes old, lies between the warning level of 10 and the
        ' error level of 60, which gives the Warning subject. The 2-hour-old reading is superseded
        ' by it. The task monitor's raw value is '95 minutes'.
        Scalar("INSERT INTO tbMonitorRawData (EntityID, ServiceType, ServiceFunction, RawValue, LogDate) VALUES
                (@p0, 'LiveLink', 'Awake', 'old', localtimestamp - interval '2 hours'), (@p0, 'LiveLink', 'Awake', '07:30', localtimestamp - interval '30 minutes'),
                (@p0, 'Polling', 'Latest Data', '07:30', localtimestamp - interval '30 minutes'), (@p0, 'ServerManager', @p1, '95 minutes', localtimestamp - interval '90 minutes')", store, taskMonitor)
        ' Notice types 1, 3 and 8 send to this store's per-monitor addresses, and type 9, with no
        ' entity, gets the summary.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (1, @p0, @p1), (3, @p0, @p2), (8, @p0, @p3), (9, NULL, @p4)",
               store, Address("awake"), Address("latest"), Address("task"), Address("summary"))
        Dim task = TaskElement("TaskAutoNotification", "AutoNotification", "AutoNotification" & Id, Folder, Folder, "False")

        Run(task)

        Dim awake = Mail.MailsTo(Address("awake")).Single()
        Assert.Contains("Subject: Site" & Id & ": Live Link Awake Warning: Store " & Id, awake)
        Assert.Contains("Awake signal NOT received since 07:30", awake)
        Assert.Contains("Task duration is 95 minutes", Mail.MailsTo(Address("task")).Single())
        ' The already active Polling alarm sends nothing to its own recipient, and its
        ' AlertLastSent stays NULL.
        Assert.Empty(Mail.MailsTo(Address("latest")))
        Assert.Contains(Mail.MailsTo(Address("summary")), Function(m) m.Contains("Store " & Id) AndAlso m.Contains("Subject: System Monitor Alert"))
        Assert.Equal(DBNull.Value, Scalar("SELECT AlertLastSent FROM tbEntityMonitor WHERE EntityID = @p0 AND ServiceType = 'Polling'", store))

        ' A second pass within the one-hour repeat adds no further Awake mail.
        Run(task)
        Assert.Single(Mail.MailsTo(Address("awake")))
    End Sub

    <Fact>
    Public Sub AnAlarmIsMailedAgainAfterTheRepeatHoursOfItsStatus()
        Dim task As New TaskAutoNotification()
        ' An alarm that has never been sent is mailed straight away.
        Assert.True(task.CheckEmailTime(New Monitor With {.AlertLastSent = DBNull.Value, .Status = 1}))
        ' Warning (status 1) last sent 2 h ago with a 1-hour warning repeat: 2 > 1, so it is
        ' mailed again.
        Assert.True(task.CheckEmailTime(New Monitor With {.AlertLastSent = Date.UtcNow.AddHours(-2), .Status = 1, .AlarmWarningRepeatHours = 1, .AlarmErrorRepeatHours = 3}))
        ' Error (status 2) uses the 3-hour error repeat instead: 2 < 3, so not yet.
        Assert.False(task.CheckEmailTime(New Monitor With {.AlertLastSent = Date.UtcNow.AddHours(-2), .Status = 2, .AlarmWarningRepeatHours = 1, .AlarmErrorRepeatHours = 3}))
        ' Status 0 is never mailed.
        Assert.False(task.CheckEmailTime(New Monitor With {.AlertLastSent = Date.UtcNow.AddHours(-2), .Status = 0}))
    End Sub

    <Fact>
    Public Sub CubeSecurityGoesToTheDirectoryOfEachHostOnlyWithAGroup()
        NewEntity(4)
        Dim task = TaskElement("TaskCubeSecurity", "CubeSecurity", "CubeSecurity" & Id, Folder, Folder, "False")

        ' With hosts but no group, the run logs no exception.
        Assert.DoesNotContain("Exception:", Run(task, "CubeSecurityHosts", "hostA"))
        ' WinNT:// directories are Windows only: Mono's System.DirectoryServices refuses them.
        Assert.Contains("Exception: ", Run(task, "ReportPortalNtGroup", "Portal", "CubeSecurityHosts", "hostA,,hostB"))
    End Sub

    Private Function Contact(ByVal who As String) As Integer
        ' Each contact's address is Address(who), so a party's mail is found by the same word that
        ' named it.
        Return CInt(Scalar("INSERT INTO tbContact (ContactName, User_EMail) VALUES (@p0, @p1) RETURNING ContactID", who, Address(who)))
    End Function

    Private Function ActionDates() As XElement
        ' Each Set element ties a task field to the setting of the same name, so the settings
        ' given to Run switch lease, contract and auto-notification handling on or off.
        Dim task = TaskElement("TaskActionDates", "ActionDates", "ActionDates" & Id, Folder, Folder, "False")
        For Each field In {"LeaseManager", "ContractManager", "UseAutoNotification"}
            task.Add(New XElement("Set", New XAttribute("Field", field), New XAttribute("Setting", field)))
        Next
        Return task
    End Function

    <Fact>
    Public Sub ActionDatesRemindTheChosenPartiesOfADateWithinItsReminderOnce()
        Dim entity = NewEntity(4)
        ' The review date is 5 days away with a 7-day reminder for all parties, so it is due now.
        ' The option date is 10 days away with a 7-day reminder, so it is not due yet.
        Dim lease = CInt(Scalar("INSERT INTO tbLease (LeaseName, EntityID, ReviewDate, ReviewRemindParties, ReviewReminder, LeaseOptionDate, OptionRemindParties, OptionReminder,
                LessorContactID, ManagerContactID, LesseeContactID, SubLesseeContactID) VALUES (@p0, @p1, current_date + 5, 'All Parties', '7 Days Prior',
                current_date + 10, 'Lessor', '7 Days Prior', @p2, @p3, @p4, @p5) RETURNING LeaseID", "Lease " & Id, entity, Contact("lessor"), Contact("manager"), Contact("lessee"), Contact("sublessee")))
        ' A review date two days in the past gets no reminder, but it leaves an audit row with
        ' LogStatus 0.
        Dim pastLease = CInt(Scalar("INSERT INTO tbLease (LeaseName, ReviewDate, ReviewRemindParties, ReviewReminder) VALUES (@p0, current_date - 2, 'All Parties', '7 Days Prior') RETURNING LeaseID", "Old " & Id))
        ' This lease has only a lessor contact, yet it is still reminded and logged once.
        Dim noManager = CInt(Scalar("INSERT INTO tbLease (LeaseName, ReviewDate, ReviewRemindParties, ReviewReminder, LessorContactID) VALUES (@p0, current_date + 5, 'All Parties', '7 Days Prior', @p1) RETURNING LeaseID", "Lone " & Id, Contact("lone")))
        ' The contract review tomorrow has No Reminder, so party1 gets nothing. The option date 14
        ' days away, with a 14-day reminder for Party 2, is due.
        Scalar("INSERT INTO tbContract (ContractTitle, EntityID, ReviewDate, ReviewRemindParties, ReviewReminder, ContractOptionDate, OptionRemindParties, OptionReminder,
                BetweenContactID, And1ContactID) VALUES (@p0, @p1, current_date + 1, 'All Parties', 'No Reminder', current_date + 14, 'Party 2', '14 Days Prior', @p2, @p3)",
               "Contract " & Id, entity, Contact("party1"), Contact("party2"))
        Dim task = ActionDates()

        Dim output = Run(task, "LeaseManager", "True", "ContractManager", "True", "UseAutoNotification", "False")

        Assert.Contains("Completed", output)
        For Each who In {"lessor", "manager", "lessee"}
            Assert.Contains("Subject: Lease ReviewDate Reminder for: Lease " & Id, Mail.MailsTo(Address(who)).Single())
        Next
        ' The sub-lessee is expected to get nothing even for an All Parties reminder.
        Assert.Empty(Mail.MailsTo(Address("sublessee")))
        Assert.Empty(Mail.MailsTo(Address("party1")))
        Assert.Contains("Subject: Contract OptionDate Reminder for: Contract " & Id, Mail.MailsTo(Address("party2")).Single())
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbNotificationLog WHERE ModuleName = 'Lease' AND ModuleID = @p0", lease)))
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbNotificationLog WHERE ModuleName = 'Lease' AND ModuleID = @p0", pastLease)))
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbNotificationLog WHERE ModuleName = 'Lease' AND ModuleID = @p0", noManager)))
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbNotificationAuditLog WHERE ModuleName = 'Lease' AND ModuleID = @p0 AND LogStatus = 0", pastLease)))
        ' The newest audit row closes the run with an error count.
        Assert.Contains("End Processing (Error Count: ", CStr(Scalar("SELECT LogMessage FROM tbNotificationAuditLog ORDER BY NotificationAuditLogID DESC LIMIT 1")))

        ' A second run adds no mail for lessor or lone, so each due date is reminded only once.
        Run(task, "LeaseManager", "True", "ContractManager", "True", "UseAutoNotification", "False")
        Assert.Single(Mail.MailsTo(Address("lessor")))
        Assert.Single(Mail.MailsTo(Address("lone")))
    End Sub

    <Fact>
    Public Sub ActionDatesThroughAutoNotificationMailTheContactAndTheNoticeTypesRecipients()
        Dim entity = NewEntity(4)
        ' An option date of today with a 7-day reminder is due, and Party 1 is the
        ' BetweenContactID.
        Scalar("INSERT INTO tbContract (ContractTitle, EntityID, ContractOptionDate, OptionRemindParties, OptionReminder, BetweenContactID) VALUES (@p0, @p1, current_date, 'Party 1', '7 Days Prior', @p2)",
               "Contract " & Id, entity, Contact("party1"))
        ' Notice type 11 for this entity adds the office address to the contract mails.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (11, @p0, @p1)", entity, Address("office"))

        Run(ActionDates(), "LeaseManager", "False", "ContractManager", "True", "UseAutoNotification", "True")

        Dim sent = Mail.MailsTo(Address("party1")).Single()
        ' The office address appears inside the message found for party1.
        Assert.Contains(Address("office"), sent)
        Assert.Contains("Subject: Contract OptionDate Reminder for: Contract " & Id, sent)
    End Sub

    <Fact>
    Public Sub ProactiveStoreAlertReplacesTheStoresAlertWithTheShiftsPastAThreshold()
        Dim store = NewEntity(4)
        ' Two rules: one with threshold 10 and max 12, and one with threshold 14 and max 16.
        Scalar("INSERT INTO tbWorkRestrictionRule (EntityID, Criteria, MaxValue, Threshold) VALUES (@p0, 128, 12, 10), (@p0, 512, 16, 14)", store)
        Dim staff = {"Ann", "Bob", "Cid"}.Select(Function(name) Scalar("INSERT INTO tbEmployee (FirstName, LastName) VALUES (@p0, @p1) RETURNING EmployeeID", name, Id)).ToArray()
        ' Ann has one open 11-hour shift, Bob has two back-to-back shifts of 8 and 7 hours, and
        ' Cid has one open 3-hour shift.
        Scalar("INSERT INTO tbWorkedShift (EntityID, SystemEmployeeID, LabourDay, StartTime, EndTime) VALUES
                (@p0, @p1, current_date, localtimestamp - interval '11 hours', NULL), (@p0, @p2, current_date, localtimestamp - interval '15 hours', localtimestamp - interval '7 hours'),
                (@p0, @p2, current_date, localtimestamp - interval '7 hours', localtimestamp), (@p0, @p3, current_date, localtimestamp - interval '3 hours', NULL)", store, staff(0), staff(1), staff(2))
        ' Two alert users, which become the two recipients counted at the end.
        Scalar("INSERT INTO tbAlertUser (EntityID, UserName) VALUES (@p0, 'manager'), (@p0, 'owner')", store)
        ' An older alert of the store, which the run is expected to delete.
        Dim old = CInt(Scalar("INSERT INTO tbAlert (EntityID, AlertTypeID, Target, Subject) VALUES (@p0, 1, 1, 'Earlier') RETURNING AlertID", store))

        Run(TaskElement("TaskProactiveStoreAlert", "ProactiveStoreAlert", "ProactiveStoreAlert" & Id))

        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbAlert WHERE AlertID = @p0", old)))
        ' The replacement alert runs for 7 days from its start.
        Dim alert = CInt(Scalar("SELECT AlertID FROM tbAlert WHERE EntityID = @p0 AND Subject = 'Work Restriction Validation Alert' AND EndDate = StartDate + interval '7 days'", store))
        Dim lines = CStr(Scalar("SELECT Description FROM tbAlert WHERE AlertID = @p0", alert)).Split({vbLf}, StringSplitOptions.None)
        ' Cid's 3 hours pass neither threshold, so only two lines remain.
        Assert.Equal(2, lines.Length)
        ' Ann's 11 hours exceed the threshold of 10 and are reported as shift hours.
        Assert.StartsWith("Ann " & Id & ": WorkRestriction: Shift hours 11 hours", lines(0))
        ' Bob's 8 + 7 = 15 hours exceed the threshold of 14 and are reported as working hours
        ' across his shifts.
        Assert.StartsWith("Bob " & Id & ": WorkRestriction: Working hours 15 hours", lines(1))
        Assert.Equal(2, CInt(Scalar("SELECT count(*) FROM tbAlertRecipient WHERE AlertID = @p0", alert)))
    End Sub
End Class
