Imports System.IO.Compression
Imports Brinofen.BusinessObjects

''' <summary>TaskExceptions, TaskReports, TaskScheduledReports, TaskPreGenerateReports.</summary>
Public Class ReportTasksTests
    ''' <summary>
    ''' Each test gets its own folder, which is also used as the temporary report folder.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Entity As Integer = New Random().Next(100000, 900000)

    ''' <summary>One Server Manager pass of the task, made due; returns the exit code.</summary>
    Private Function RunTask(ByVal taskClass As String, ByVal key As String, ByVal extraArgs() As String, ParamArray settings() As String) As Integer
        Dim name = key & Guid.NewGuid().ToString("N")
        UseSettings({"AutoStart" & key, "True", "TempReportFolder", Folder}.Concat(settings).ToArray())
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        Return RunServerManager(Folder, TaskElement(taskClass, key, {name, Folder, Folder, "False"}.Concat(extraArgs).ToArray()))
    End Function

    Private Sub Refund(ByVal entityID As Integer, ByVal amount As Decimal)
        ' Writes one Refunds row dated yesterday at 10:00 (current_date - 1 plus a 10:00 time),
        ' the day the report tests read.
        Scalar("INSERT INTO tbPolledData (EntityID, TransactionDate, PollItem, Amount) VALUES (@p0, current_date - 1 + time '10:00', 'Refunds', @p1)", entityID, amount)
    End Sub

    <Fact>
    Public Sub ExceptionsMailTheReportToHeadOfficeAndToStoresWithExceptions()
        Dim quiet = Entity + 1, ho = "ho" & Entity & "@exceptions.test"
        ' Clearing tbException leaves the Refunds rule as the only exception, so every mail
        ' counted comes from it.
        Scalar("DELETE FROM tbException")
        Scalar("INSERT INTO tbException (ExceptionCode, ExceptionReport, PreviousDay, Criteria, ExceptionAmount, NotifyHO, EMail, NotifyStores) VALUES ('Refunds', 'RENVATEC_Report_ExceptionRefunds.rpt', 1, 7, 50, true, @p0, true)", ho)
        Scalar("INSERT INTO tbEntity (EntityID, Entity, Contact_Email) VALUES (@p0, 'Loud', @p1), (@p2, 'Quiet', @p3)", Entity, "store" & Entity & "@exceptions.test", quiet, "store" & quiet & "@exceptions.test")
        ' The store with -80 is expected to be mailed and the one with -20 not, against the
        ' exception amount of 50.
        Refund(Entity, -80)
        Refund(quiet, -20)

        Using mail As New MailServer
            Assert.Equal(0, RunTask("TaskExceptions", "Exceptions", {}, "SmtpPort", mail.Port.ToString()))

            Dim messages = mail.MailsTo("@exceptions.test")
            Assert.Contains(messages, Function(m) m.Contains(ho) AndAlso m.Contains("Refunds - Exception Report.") AndAlso m.Contains(".pdf"))
            Assert.Contains(messages, Function(m) m.Contains("store" & Entity & "@"))
            Assert.DoesNotContain(messages, Function(m) m.Contains("store" & quiet & "@"))
        End Using
        ' Several exception PDFs may be written; Single picks the one whose text names this store
        ' and fails if there are none or two.
        Dim storeReport = Directory.GetFiles(Folder, "RENVATEC_Report_ExceptionRefunds_*.pdf").Select(Function(f) File.ReadAllText(f)).Single(Function(t) t.Contains("StoreId: " & Entity))
        Assert.Contains(Entity & " | " & Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & " 10:00 | Refunds | -80", storeReport)
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastRunTime FROM tbAutoManager WHERE ProcessID = 3 AND LastRunTime > now() - interval '1 minute'"))
    End Sub

    <Fact>
    Public Sub AdvancedReportsAreRegeneratedAndZippedOrTheFailureIsAuditedAndMailed()
        Dim database = "Reports" & Entity
        ' The fixed C:\SiteData\RENVATEC\ folder lands under the working folder on Mono.
        Dim reports = Path.Combine(Environment.CurrentDirectory, "C:", "SiteData", "RENVATEC", database, "AdvancedReports")
        Directory.CreateDirectory(reports)
        File.WriteAllText(Path.Combine(reports, "Sales.xls"), "workbook")
        ' Backdating the workbook by a day lets the check after the run show that it was
        ' rewritten.
        File.SetLastWriteTime(Path.Combine(reports, "Sales.xls"), Date.Now.AddDays(-1))
        ' Switching off every other report's regeneration flag leaves only the two reports
        ' inserted below.
        Scalar("UPDATE tbReportAdvanced SET ServerReGen = false")
        ' 'Sales' has its file in place and a set InProgressCode, which must be cleared. 'Gone'
        ' has no file and must be audited, mailed to support and still get a GenDate.
        Dim regenerated = CInt(Scalar("INSERT INTO tbReportAdvanced (Title, ReportFileName, ServerReGen, InProgressCode) VALUES ('Sales', 'Sales.xls', true, 'x') RETURNING ReportAdvancedID"))
        Dim missing = CInt(Scalar("INSERT INTO tbReportAdvanced (Title, ReportFileName, ServerReGen) VALUES ('Gone', 'Gone.xls', true) RETURNING ReportAdvancedID"))
        Scalar("INSERT INTO tbAutoManagerRequest (Request) VALUES ('AdvReportsRegen') ON CONFLICT DO NOTHING")

        Using mail As New MailServer
            Assert.Equal(0, RunTask("TaskReports", "Reports", {}, "SmtpPort", mail.Port.ToString(), "ReportDBName", database, "WinZipPath", "wzzip.exe"))

            Assert.Contains(mail.MailsTo("support@vendor.example"), Function(m) m.Contains("Gone.xls"))
        End Using
        Assert.True(File.GetLastWriteTime(Path.Combine(reports, "Sales.xls")) > Date.Now.AddMinutes(-5))
        Assert.Equal(DBNull.Value, Scalar("SELECT InProgressCode FROM tbReportAdvanced WHERE ReportAdvancedID = @p0", regenerated))
        Assert.NotEqual(DBNull.Value, Scalar("SELECT GenDate FROM tbReportAdvanced WHERE ReportAdvancedID = @p0", missing))
        Assert.Equal(1L, CLng(Scalar("SELECT count(*) FROM tbAuditLog WHERE Title = 'Error trying to AUTO re-gen Excel Report.' AND Message LIKE @p0", "%" & database & "%Gone.xls%")))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM tbAutoManagerRequest WHERE Request = 'AdvReportsRegen'")))
        ' WinZip runs on its own after the task: wait for the archive.
        Dim zip = Path.Combine(reports, "Sales.zip")
        Threading.SpinWait.SpinUntil(Function() File.Exists(zip) AndAlso New FileInfo(zip).Length > 0, 20000)
        ' A non-empty archive may still be in the middle of being written, so the test waits a
        ' further half second before opening it.
        Threading.Thread.Sleep(500)
        Using archive = ZipFile.OpenRead(zip)
            Assert.Equal("Sales.xls", archive.Entries.Single().Name)
        End Using
    End Sub

    <Fact>
    Public Sub ScheduledReportsAreMailedAndAFailureIsNotified()
        Dim title = "Refunds " & Entity, admin = "admin" & Entity & "@scheduled.test"
        ' Deactivating all action items of type 5 leaves only the four inserted below to run.
        Scalar("UPDATE tbActionItem SET Active = false WHERE ActionTypeID = 5")
        Scalar("DELETE FROM tbAutoNotification WHERE EmailAddress LIKE '%@scheduled.test'")
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (@p0, 0, @p1)", CInt(AutoNotification.AutoNotificationType.GeneralNotification), admin)
        ' The weekly item started 7 days ago with RecurDays 7 and is expected to be mailed. The
        ' two 'Broken' items name a report that does not exist, and the 'Tomorrow' item is not yet
        ' due.
        Scalar("INSERT INTO tbActionItem (ActionTypeID, Title, EntityID, StartDate, RecurDays, ReportFileName, EMail) VALUES (5, @p0, @p1, current_date - 7, 7, 'RENVATEC_Report_ExceptionRefunds.rpt', @p2), (5, 'Broken ' || @p1, @p1, current_date, 0, 'NoSuchReport.rpt', @p2), (5, 'Broken ' || @p1, @p1, current_date, 0, 'NoSuchReport.rpt', @p2), (5, 'Tomorrow ' || @p1, @p1, current_date + 1, 0, 'RENVATEC_Report_ExceptionRefunds.rpt', @p2)", title, Entity, "store" & Entity & "@scheduled.test")
        Refund(Entity, -30)

        Using mail As New MailServer
            Assert.Equal(0, RunTask("TaskScheduledReports", "ScheduledReports", {}, "SmtpPort", mail.Port.ToString()))

            Dim messages = mail.MailsTo("@scheduled.test")
            Assert.Single(messages, Function(m) m.Contains("store" & Entity & "@") AndAlso m.Contains(title))
            ' Single requires exactly one failure mail to the admin, even though two 'Broken'
            ' items share that title. The mail must be plain text and include a stack-trace line.
            Dim failure = messages.Single(Function(m) m.Contains(admin) AndAlso m.Contains("Scheduled Report generation failed: Broken " & Entity))
            Assert.Contains("Content-Type: text/plain", failure)
            Assert.Contains(vbLf & "  at Brinofen.Reporting.ReportFactory.CreateReport", failure)
        End Using
        Dim report = Directory.GetFiles(Folder, "*.pdf").Select(Function(f) File.ReadAllText(f)).Single()
        Assert.Contains("| Refunds | -30", report)
    End Sub

    <Fact>
    Public Sub ReportsArePregeneratedForEachStoreOfTheZone()
        ' The zone ID reuses the store's number; only Entity is placed in the zone, so no folder
        ' may appear for the other store.
        Dim zone = Entity, other = Entity + 1
        Scalar("INSERT INTO tbEntity (EntityID, Entity) VALUES (@p0, 'Zoned'), (@p1, 'Elsewhere')", Entity, other)
        Scalar("INSERT INTO tbEntityZone (ZoneID, EntityID) VALUES (@p0, @p1)", zone, Entity)
        Refund(Entity, -45)

        ' The extra task arguments are the zone, the "Yesterday" period and the report file.
        ' Output goes under ReportFilePath, into one folder per store ID.
        Assert.Equal(0, RunTask("TaskPreGenerateReports", "GenerateReportsTask", {zone.ToString(), "Yesterday", "RENVATEC_Report_ExceptionRefunds.rpt"}, "ReportFilePath", Folder))

        Dim report = File.ReadAllText(Path.Combine(Folder, Entity.ToString(), "RENVATEC_Report_ExceptionRefunds.pdf"))
        Assert.Contains("BeginDate: " & Date.Today.AddDays(-1).ToString("yyyy-MM-dd"), report)
        Assert.Contains("| Refunds | -45", report)
        Assert.False(Directory.Exists(Path.Combine(Folder, other.ToString())))
    End Sub
End Class
