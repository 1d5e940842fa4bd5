Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Forecasts and their cache, day markers, loyalty and rewards cards, the SAP export, the
''' web-service task, the service-method task.
''' </summary>
Public Class ForecastTests
    ''' <summary>
    ''' Each test's own folder, since xUnit makes a new instance per test. The Server Manager runs
    ''' against it and tasks write output into it.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' A random number from 100000 to 899999 that tags store names and email addresses so this
    ''' test's rows can be found.
    ''' </summary>
    Private ReadOnly Id As Integer = New Random().Next(100000, 900000)

    ''' <summary>Gives the task (a Core.xml element) a new name, schedules it now and runs one pass over it.</summary>
    Private Function Run(ByVal task As XElement, ParamArray settings() As String) As Integer
        ' The task name is the Arg element. Appending a GUID changes the caller's element in
        ' place, which is why later tests can read task.Element("Arg").Value after Run to find the
        ' task's rows.
        Dim name = task.Element("Arg")
        name.Value &= Guid.NewGuid().ToString("N")
        ' The schedule row can only be made once the name is final. The name is looked up through
        ' qryRENVATECTask_GetTask, and NextStart = now() makes the task due on this pass.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name.Value)
        Dim key = task.Attribute("Key").Value
        ' The setting names come from the Key attribute, and any extra name/value pairs follow.
        ' For Key "Forecast" with ("ForecastTaskCount", "2"), this passes AutoStartForecast=True,
        ' LogForecast=True and ForecastTaskCount=2.
        UseSettings({"AutoStart" & key, "True", "Log" & key, "True"}.Concat(settings).ToArray())
        Return RunServerManager(Folder, task)
    End Function

    Private Function Plain(ByVal taskClass As String, ByVal key As String) As XElement
        ' The key is also the task name, which Run then makes unique. Both folder arguments are
        ' the test folder.
        Return TaskElement(taskClass, key, key, Folder, Folder, "False")
    End Function

    Private Function Entity(ByVal typeId As Integer) As Integer
        ' Makes a new entity of the given type and returns its EntityID. The tests use type 4 for
        ' stores and type 2 for the office in the cache test.
        Return CInt(Scalar("INSERT INTO tbEntity (Entity, EntityTypeID) VALUES ('Store ' || @p0, @p1) RETURNING EntityID", Id, typeId))
    End Function

    Private Function ForecastEntry(ByVal entityId As Integer) As Integer
        ' Every entry gets its own rule: two weeks of history plus 10%. The forecast expectations
        ' below depend on these numbers.
        Dim rule = Scalar("INSERT INTO tbForecastRule (Name, WeeksOfHistory, AdjustmentPercent) VALUES ('Two weeks plus 10%', 2, 10) RETURNING ForecastRuleID")
        Return CInt(Scalar("INSERT INTO tbForecastEntry (EntityID, Name, ForecastRuleID) VALUES (@p0, 'Sales', @p1) RETURNING ForecastEntryID", entityId, rule))
    End Function

    Private Function Forecast(ByVal entryId As Integer, ByVal day As Integer) As Object
        ' Day is an offset from today, so 0 is today and -1 is yesterday. The purge test expects
        ' Nothing back when no forecast row exists.
        Return Scalar("SELECT Amount FROM tbForecast WHERE ForecastEntryID = @p0 AND ForecastDate = current_date + @p1::int", entryId, day)
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 asks the OS for any free loopback port. The listener is stopped straight away so
        ' the python server can bind the port it reported.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Assigning to the function name sets the return value, and the listener is still stopped
        ' afterwards.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Starts a Debian python3 program (a loopback server) and waits for its port.</summary>
    Private Shared Function StartServer(ByVal port As Integer, ByVal arguments As String) As Process
        ' UseShellExecute False starts the interpreter directly as a child process. The caller
        ' owns it and must kill it.
        Dim server = Process.Start(New ProcessStartInfo("/usr/bin/python3", arguments) With {.UseShellExecute = False})
        ' Polls up to 100 times with 100 ms sleeps, about ten seconds, until a TCP connect works.
        ' The process is returned even if the port never opened.
        For i = 1 To 100
            Try
                ' The connection is opened and disposed at once; it only probes whether the server
                ' is listening.
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return server
    End Function

    <Fact>
    Public Sub GenerateForecastsAveragesTheWeekdayOverTheRuleWeeksInParallelWorkers()
        Dim store = Entity(4), entries = {ForecastEntry(store), ForecastEntry(store), ForecastEntry(store)}
        ' DaysToForecast of 8 makes eight forecast days per entry, today through today + 7, as
        ' checked below.
        Scalar("INSERT INTO tbCustomisation (CustomisationFunction, EntityID, Value) VALUES ('DaysToForecast', @p0, '8')", store)
        ' For today's weekday, the two weeks of history hold 60 + 40 = 100 at -7 and 200 at -14.
        ' The 999 at -21 is outside the two weeks. (100 + 200) / 2 = 150, and +10% gives 165.
        ' Tomorrow's weekday has only the 50 at -6, so (50 + 0) / 2 = 25, and +10% gives 27.5. Day
        ' 7 is today's weekday again, so it is 165.
        Scalar("INSERT INTO tbPolledData (EntityID, TransactionDate, Amount) VALUES (@p0, current_date - 7, 60), (@p0, current_date - 7, 40), (@p0, current_date - 14, 200), (@p0, current_date - 21, 999), (@p0, current_date - 6, 50)", store)

        ' Two workers share three entries, and each entry must still get all eight days.
        Assert.Equal(0, Run(Plain("TaskGenerateForecasts", "Forecast"), "ForecastTaskCount", "2"))

        For Each entry In entries
            Assert.Equal(165D, CDec(Forecast(entry, 0)))
            Assert.Equal(27.5D, CDec(Forecast(entry, 1)))
            Assert.Equal(165D, CDec(Forecast(entry, 7)))
            Assert.Equal(8, CInt(Scalar("SELECT count(*) FROM tbForecast WHERE ForecastEntryID = @p0", entry)))
        Next
    End Sub

    <Fact>
    Public Sub ForecastPurgeDeletesTheForecastsOfDaysGone()
        Dim entry = ForecastEntry(Entity(4))
        ' Columns are positional: entry, date, amount, timestamp. One forecast is yesterday's and
        ' one today's.
        Scalar("INSERT INTO tbForecast VALUES (@p0, current_date - 1, 1, now()), (@p0, current_date, 2, now())", entry)

        Assert.Equal(0, Run(Plain("TaskForecast", "ForecastPurge")))

        ' The past day's forecast is gone; today's survives with its amount 2.
        Assert.Null(Forecast(entry, -1))
        Assert.Equal(2D, CDec(Forecast(entry, 0)))

        ' A purge that cannot take its lock (an unreadable lock file) has not run: it stays due.
        Dim locked = "Locked" & Guid.NewGuid().ToString("N")
        ' The lock file holds malformed XML, so the task cannot read its lock. It sits in the
        ' folder under the task's name with "_Lock.xml" appended.
        File.WriteAllText(Path.Combine(Folder, locked & "_Lock.xml"), "<Mutexes")
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", locked)
        ' This element passes "True" as its last argument where Plain passes "False". The name is
        ' not made unique by Run here, so it is scheduled by hand on the line above.
        RunServerManager(Folder, TaskElement("TaskForecast", "ForecastPurge", locked, Folder, Folder, "True"))
        ' LastRunTime stays NULL, so the blocked purge is not recorded as run and remains due.
        Assert.Equal(DBNull.Value, Scalar("SELECT s.LastRunTime FROM tbTaskSchedule s, tbTask t WHERE s.TaskNameId = t.TaskNameId AND t.TaskName = @p0", locked))
    End Sub

    <Fact>
    Public Sub ForecastingCacheSumsTheOpenStoresForecastsFromToday()
        ' The stores are an open one, one closed yesterday, and an office of type 2.
        Dim open = Entity(4), closed = Entity(4), office = Entity(2)
        Scalar("UPDATE tbEntity SET CloseDate = now() - interval '1 day' WHERE EntityID = @p0", closed)
        ' The open store appears twice, so it gets two entries, each with 5 yesterday and 7
        ' tomorrow.
        For Each store In {open, open, closed, office}
            Scalar("INSERT INTO tbForecast VALUES (@p0, current_date - 1, 5, now()), (@p0, current_date + 1, 7, now())", ForecastEntry(store))
        Next
        ' A stale cache row from three days ago that the task must remove.
        Scalar("INSERT INTO tbForecastingCache VALUES (@p0, current_date - 3, 1, now())", open)

        Assert.Equal(0, Run(Plain("TaskUpdateForecastingCache", "UpdateForecastingCache")))

        ' Tomorrow is 7 + 7 = 14 from the open store's two entries. Yesterday's 5s are left out
        ' because only days from today on are summed.
        Assert.Equal(14D, CDec(Scalar("SELECT sum(Amount) FROM tbForecastingCache WHERE EntityID = @p0 AND ForecastDate = current_date + 1", open)))
        ' Only tomorrow's row is left: the stale row is gone, and yesterday has no row.
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbForecastingCache WHERE EntityID = @p0", open)))
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbForecastingCache WHERE EntityID IN (@p0, @p1)", closed, office)))
    End Sub

    <Fact>
    Public Sub TradingDayRebuildsPregeneratesAndPopulatesMarkersPastAFailingSite()
        Dim trading = Entity(4), market = Entity(4), broken = Entity(4)
        ' An invalid time zone makes this site fail. The run must carry on to the other sites and
        ' still return 0.
        Scalar("UPDATE tbEntity SET TimeZone = 'Nowhere/Else' WHERE EntityID = @p0", broken)
        ' The day starts at 06:00 and has two shifts, so each shift lasts 12 hours.
        Scalar("INSERT INTO tbMxDayRule (EntityID, RuleType, DayStartTime, ShiftsPerDay, DaysToPregenerate) VALUES (@p0, 'TradingDay', '06:00', 2, 3)", trading)
        Scalar("INSERT INTO tbMxDayRule (EntityID, RuleType, HoursDelayToPopulate) VALUES (@p0, 'MarketHoursDay', 0), (@p1, 'MarketHoursDay', 0)", broken, market)
        ' Regeneration covers two days either side, which is why the count below looks at
        ' current_date - 2 to + 2.
        Scalar("INSERT INTO tbCustomisation (CustomisationFunction, EntityID, Value) VALUES ('RegenerateDaysAndShiftsRangeForEntity', @p0, '2')", trading)
        Scalar("INSERT INTO tbDayShiftMarker (EntityID, DayType, BusinessDate, ShiftNo, StartTime, EndTime, CreatedTime) VALUES (@p0, 'TradingDay', current_date - 1, 0, now(), now(), now())", trading)
        Scalar("INSERT INTO tbDayShiftMarker (EntityID, DayType, BusinessDate, ShiftNo, StartTime, EndTime, CreatedTime) VALUES (@p0, 'MarketHoursDay', current_date - 3, 0, now(), now(), now())", market)

        Assert.Equal(0, Run(Plain("TaskTradingDay", "TradingDay")))
        ' The invalid zone is cleared once the run is done, so the shared entity row no longer has
        ' it.
        Scalar("UPDATE tbEntity SET TimeZone = NULL WHERE EntityID = @p0", broken)

        ' Five business dates each hold a day marker (ShiftNo 0) and shifts 1 and 2, so 5 × 3 =
        ' 15.
        Assert.Equal(15, CInt(Scalar("SELECT count(*) FROM tbDayShiftMarker WHERE EntityID = @p0 AND BusinessDate BETWEEN current_date - 2 AND current_date + 2", trading)))
        ' Shift 1 starts at 06:00, so shift 2 starts 12 hours later at 18:00 on the same business
        ' date.
        Assert.Equal(CDate(Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & " 18:00"),
                     Scalar("SELECT StartTime FROM tbDayShiftMarker WHERE EntityID = @p0 AND BusinessDate = current_date - 1 AND ShiftNo = 2", trading))
        ' The market site already had a marker at -3. With no populate delay, it gains day markers
        ' for -2, -1 and today, which makes 3.
        Assert.Equal(3, CInt(Scalar("SELECT count(*) FROM tbDayShiftMarker WHERE EntityID = @p0 AND BusinessDate > current_date - 3 AND ShiftNo = 0", market)))
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbDayShiftMarker WHERE EntityID = @p0", broken)))
    End Sub

    <Fact>
    Public Sub LoyaltyTurnsPointsIntoMailedBenefitsHandsThemOnAndExpiresCards()
        ' The card number is 20 random hex characters. The address carries the test id so the mail
        ' server can pick out this test's mail. Expiry is given in days from today, as text cast
        ' to int.
        Dim card = Function(status As String, points As Integer, expiry As String) CInt(Scalar(
            "INSERT INTO tbLoyaltyCard (CardNumber, CustomerName, Email, Status, Points, ExpiryDate) VALUES (@p0, 'Ann', @p1, @p2, @p3, current_date + @p4::int) RETURNING LoyaltyCardID",
            Guid.NewGuid().ToString("N").Substring(0, 20), "ann" & Id & "@example.test", status, points, expiry))
        ' The earner starts 100 points short of the benefit's 1,000,000. The old card expired
        ' yesterday.
        Dim earner = card("Active", 999900, "30"), replaced = card("Active", 0, "30"), replacement = card("Active", 0, "30"), old = card("Active", 0, "-1")
        Scalar("INSERT INTO tbBenefit (Name, PointsRequired, ValidDays) VALUES ('Free coffee', 1000000, 30)")
        ' Only the 150 dated now is counted; the 7 dated two days ahead is not. 999,900 + 150 =
        ' 1,000,050 pays for one benefit and leaves the 50 asserted below.
        Scalar("INSERT INTO tbLoyaltyTransaction (LoyaltyCardID, TransactionDate, Points) VALUES (@p0, now(), 150), (@p0, now() + interval '2 days', 7)", earner)
        Scalar("UPDATE tbLoyaltyCard SET ReplacedByCardID = @p1 WHERE LoyaltyCardID = @p0", replaced, replacement)
        ' The replaced card holds a live, already-emailed benefit, which must pass to its
        ' replacement.
        Scalar("INSERT INTO tbCustomerBenefit (LoyaltyCardID, BenefitID, IssuedDate, ExpiryDate, Emailed) SELECT @p0, max(BenefitID), current_date, current_date + 5, true FROM tbBenefit", replaced)
        ' The number of end messages before the run, so the check can require exactly one more.
        Dim ends = CInt(Scalar("SELECT count(*) FROM tbPolledLog WHERE Message = 'End Loyalty Processing'"))
        Using mail As New MailServer
            ' The SMTP settings point the task at the local mail server for this run.
            Assert.Equal(0, Run(Plain("TaskLoyalty", "Loyalty"), "SmtpServer", "127.0.0.1", "SmtpPort", mail.Port.ToString()))
            ' Reading the mail inside the Using block, before the server is disposed.
            Assert.Contains("Free coffee", String.Concat(mail.MailsTo("ann" & Id & "@example.test")))
        End Using

        Assert.Equal(50, CInt(Scalar("SELECT Points FROM tbLoyaltyCard WHERE LoyaltyCardID = @p0", earner)))
        Assert.Equal(True, Scalar("SELECT Emailed FROM tbCustomerBenefit b JOIN tbBenefit USING (BenefitID) WHERE LoyaltyCardID = @p0 AND PointsRequired = 1000000", earner))
        ' The replacement now holds exactly one benefit, the one handed on.
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbCustomerBenefit WHERE LoyaltyCardID = @p0", replacement)))
        Assert.Equal("Expired", Scalar("SELECT Status FROM tbLoyaltyCard WHERE LoyaltyCardID = @p0", old))
        Assert.Equal(ends + 1, CInt(Scalar("SELECT count(*) FROM tbPolledLog WHERE Message = 'End Loyalty Processing'")))
    End Sub

    <Fact>
    Public Sub RewardsActivatesNewCards()
        ' A card with only a number, so the new-card path must set its status and activation date.
        Dim card = Scalar("INSERT INTO tbLoyaltyCard (CardNumber) VALUES (@p0) RETURNING LoyaltyCardID", Guid.NewGuid().ToString("N").Substring(0, 20))

        Assert.Equal(0, Run(Plain("TaskRewards", "Rewards")))

        Assert.Equal("Active", Scalar("SELECT Status FROM tbLoyaltyCard WHERE LoyaltyCardID = @p0 AND ActivatedDate IS NOT NULL", card))
    End Sub

    <Fact>
    Public Sub SAPExportsDCAOverTheRangeAndBPOSForTheTradingDay()
        Dim site = Entity(4)
        ' The cost centre is "CC" followed by the site id, which lets lines for this site be found
        ' in shared export files.
        Scalar("UPDATE tbEntity SET SAPCostCentre = 'CC' || @p0::text, MannedBPOS = true WHERE EntityID = @p0", site)
        ' Yesterday's Coffee is 2 + 1 = 3 units for 7.5 + 3 = 10.50. Across the range, Tea is 1 +
        ' 1 = 2 units for 4 + 1 = 5.00. The trading day at -2 holds only the 1 Tea for 1.00.
        Scalar("INSERT INTO tbPolledData (EntityID, TransactionDate, PollItem, Quantity, Amount) VALUES (@p0, current_date - 1, 'Coffee', 2, 7.5), (@p0, current_date - 1, 'Coffee', 1, 3), (@p0, current_date - 3, 'Tea', 1, 4), (@p0, current_date - 2, 'Tea', 1, 1)", site)
        ' The date n days ago in yyyyMMdd, the form used in the file names and lines.
        Dim day = Function(n As Integer) Date.Today.AddDays(-n).ToString("yyyyMMdd")

        Dim sap = Plain("TaskSAP", "SAP")
        For Each field In {"DCAExport", "BPOSExport", "PostingDate", "ExportStartDate", "ExportEndDate", "TradingDay"}
            ' Each Set binds a task field to the setting of the same name, so the values passed to
            ' Run reach the task.
            sap.Add(New XElement("Set", New XAttribute("Field", field), New XAttribute("Setting", field)))
        Next

        ' The range is -3 to -1, and TradingDay 2 points the BPOS export at two days ago.
        Assert.Equal(0, Run(sap, "SAPExportDir", Folder, "ExportStartDate", Date.Today.AddDays(-3).ToString("yyyy-MM-dd"), "ExportEndDate", Date.Today.AddDays(-1).ToString("yyyy-MM-dd"),
                            "PostingDate", "2026-05-31", "TradingDay", "2", "DCAExport", "True", "BPOSExport", "True"))

        Dim cc = "CC" & site
        ' The daily DCA file lists each day's item totals: posting date, day, cost centre, item,
        ' quantity, amount. The file name spans the range.
        Assert.Contains(String.Join("|", "20260531", day(1), cc, "Coffee", "3", "10.50"), File.ReadAllLines(Path.Combine(Folder, "DCA_" & day(3) & "_" & day(1) & ".txt")))
        ' The DCA2 file totals each item over the whole range and gives the start and end dates in
        ' each line.
        Assert.Contains(String.Join("|", "20260531", day(3), day(1), cc, "Tea", "2", "5.00"), File.ReadAllLines(Path.Combine(Folder, "DCA2_" & day(3) & "_" & day(1) & ".txt")))
        ' Other sites' data may land in the same BPOS file, so only lines with this cost centre
        ' are compared.
        Assert.Equal({String.Join("|", day(2), day(2), cc, "Tea", "1", "1.00")}, File.ReadAllLines(Path.Combine(Folder, "BPOS_" & day(2) & "_" & day(2) & ".txt")).Where(Function(l) l.Contains("|" & cc & "|")).ToArray())
        ' Pending must exist and be empty after the run; GetFiles throws on a missing folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "Pending")))
    End Sub

    ''' <summary>A web-service task (Core.xml arguments) reading the loopback stand-in on the port.</summary>
    Private Function WebService(ByVal port As Integer, ByVal password As String) As XElement
        Dim url = "http://127.0.0.1:" & port
        ' The arguments are positional. Only the port and password change between tests, and the
        ' credentials otherwise match the ones given to the stub server.
        Return TaskElement("TaskWebService", "WebService", "WebService", "Forecast feed", "True", "2", url & "/token", url & "/forecast", "renvatec", "secret", "AU",
                           "user", password, "Rest", "7", Path.Combine(Folder, "in"), "forecast.csv", "2", "1", "True", "True")
    End Function

    Private Function StartWebService() As Tuple(Of Integer, Process)
        Dim port = FreePort(), data = Path.Combine(Folder, "data.csv")
        ' The data has a header, then zone 7 for today through today + 4 with covers 100 to 104,
        ' then a zone 8 row for tomorrow with 5.
        File.WriteAllLines(data, {"ZoneId,Region,Date,Covers"}.Concat(Enumerable.Range(0, 5).Select(Function(d) "7,AU," & Date.Today.AddDays(d).ToString("yyyy-MM-dd") & "," & (100 + d))).Concat({"8,AU," & Date.Today.AddDays(1).ToString("yyyy-MM-dd") & ",5"}))
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until it finds the folder that holds the solution file,
        ' where the stub scripts live.
        While Not File.Exists(Path.Combine(root, "RENVATEC.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        ' The script gets its port, the data file and the credentials it will accept, ending with
        ' the password "pw".
        Return Tuple.Create(port, StartServer(port, String.Format("{0} {1} {2} renvatec secret user pw", Path.Combine(root, "stubs", "WebService", "webservice.py"), port, data)))
    End Function

    <Fact>
    Public Sub WebServiceSavesTheZonesDaysFromTheOffset()
        Dim server = StartWebService(), task = WebService(server.Item1, "pw")
        Try
            Assert.Equal(0, Run(task))
        Finally
            ' The server is killed in Finally, so it stops even when the run's assertion fails.
            server.Item2.Kill()
        End Try

        ' The saved file keeps the header and only zone 7's rows for tomorrow and the day after
        ' (101 and 102). Today and zone 8 are left out.
        Assert.Equal({"ZoneId,Region,Date,Covers", "7,AU," & Date.Today.AddDays(1).ToString("yyyy-MM-dd") & ",101", "7,AU," & Date.Today.AddDays(2).ToString("yyyy-MM-dd") & ",102"},
                     File.ReadAllLines(Path.Combine(Folder, "in", "forecast.csv")))
        ' The task's saved row records the two-day span.
        Assert.Equal(2, CInt(Scalar("SELECT ForecastingNumOfDays FROM tbTaskWebService JOIN tbTask t USING (TaskNameId) WHERE t.TaskName = @p0", task.Element("Arg").Value)))
    End Sub

    <Fact>
    Public Sub AWebServiceRefusingTheLogonLeavesNoFileAndTheRunCompletes()
        ' The server accepts only "pw", so the logon is refused.
        Dim server = StartWebService(), task = WebService(server.Item1, "wrong")
        Try
            Assert.Equal(0, Run(task))
        Finally
            server.Item2.Kill()
        End Try

        Assert.False(File.Exists(Path.Combine(Folder, "in", "forecast.csv")))
        ' No file is written, but LastRunTime is set, so the run is recorded as completed.
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastRunTime FROM tbTaskSchedule s JOIN tbTask t USING (TaskNameId) WHERE t.TaskName = @p0", task.Element("Arg").Value))
    End Sub

    <Fact>
    Public Sub ServiceMethodRunsTheMethodOfItsName()
        Dim method = "Init" & Id
        ' Maps the method name to a service class and method. ON CONFLICT DO NOTHING keeps a
        ' repeat of the same name from failing the insert.
        Scalar("INSERT INTO tbServiceMethod VALUES (@p0, 'Brinofen.Services.RewardsCustomerCardsService', 'InitialiseNewCards') ON CONFLICT DO NOTHING", method)
        Dim card = Scalar("INSERT INTO tbLoyaltyCard (CardNumber) VALUES (@p0) RETURNING LoyaltyCardID", Guid.NewGuid().ToString("N").Substring(0, 20))

        ' The fifth argument is the method name registered above, which is how the task finds what
        ' to call.
        Assert.Equal(0, Run(TaskElement("TaskServiceMethod", "ServiceMethod", "ServiceMethod", "Cards", method, "True", "2", "False", "0", "0", "0", "1", "", "", "True", "True")))

        ' The named method activates new cards, the same outcome as the Rewards task.
        Assert.Equal("Active", Scalar("SELECT Status FROM tbLoyaltyCard WHERE LoyaltyCardID = @p0", card))
    End Sub
End Class
