Imports System.IO.Compression
Imports Brinofen.BusinessObjects
Imports RENVATEC.Generic.mod_RENVATEC_ServerRequest

''' <summary>
''' XSLT export profiles (the example's procedure and script, made anew for a zone)
''' turned into files by TaskXSLT, TaskServer's Generate_XSLT_Exports and TaskXSLTExport.
''' </summary>
Public Class XSLTExportTests
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Random.Next excludes its upper bound, so Store lies between 10000 and 99998; for 12345 the
    ''' Zone is 123450.
    ''' </summary>
    Private ReadOnly Store As Integer = New Random().Next(10000, 99999)
    Private ReadOnly Zone As Integer = Store * 10
    Private ReadOnly Yesterday As Date = Date.Today.AddDays(-1)

    ''' <summary>A store of the zone (EntityID = store number) with trading days and sales on each of the days.</summary>
    Private Sub AddStore(ByVal entity As Integer, ByVal zone As Integer, ParamArray days() As Date)
        ' @p2 carries the entity as text, so the store number equals the EntityID.
        Scalar("INSERT INTO tbEntity (EntityID, Entity, StoreNumber, EntityTypeID) VALUES (@p0, 'XSLT store', @p2, 4); INSERT INTO tbEntityZone (ZoneID, EntityID) VALUES (@p1, @p0)", entity, zone, entity.ToString())
        For Each tradingDay In days
            ' Each day gets two cash lines: customers 2 + 1 = 3, sales 10.5 + 4 = 14.5, tax 1.05 +
            ' 0.4 = 1.45, which are the totals Line expects.
            Scalar("INSERT INTO tbMXDay (EntityID, CalendarDay) VALUES (@p0, @p1::date); INSERT INTO tbTransactionCashDetail (EntityID, TransactionDate, CustomerCount, NetSales, Tax) VALUES (@p0, @p1::date + interval '10 hours', 2, 10.5, 1.05), (@p0, @p1::date + interval '15 hours', 1, 4, 0.4)", entity, tradingDay)
        Next
    End Sub

    ''' <summary>A new profile with the example's parameters and script over procedure; returns its id.</summary>
    Private Shared Function AddProfile(ByVal procedure As String, ByVal zone As Object) As Integer
        ' The file-name pattern puts the store number, "DS.", the month and the day together; zone
        ' may be DBNull for a profile with no zone.
        Dim profile = CInt(Scalar("INSERT INTO tbXSLTManager (XSLTManager, StoredProcedure, FileName, ZoneID) VALUES ('Test', @p0, '<storeNum>DS.<m><dd>', @p1) RETURNING XSLTManagerID", procedure, zone))
        ' The parameter rows and script are copied from the profile named 'Daily sales'.
        Scalar("INSERT INTO tbXSLTManagerDetail (XSLTManagerID, Name, SortOrder) SELECT @p0, d.Name, d.SortOrder FROM tbXSLTManagerDetail d JOIN tbXSLTManager m USING (XSLTManagerID) WHERE m.XSLTManager = 'Daily sales';
                INSERT INTO tbXSLTManagerScript (XSLTManagerID, Script) SELECT @p0, s.Script FROM tbXSLTManagerScript s JOIN tbXSLTManager m USING (XSLTManagerID) WHERE m.XSLTManager = 'Daily sales'", profile)
        Return profile
    End Function

    Private Function FileName(ByVal prefix As String, ByVal day As Date) As String
        ' Hex turns the month into one character: store 12345 on 5 December gives "12345DS.C05",
        ' and on 5 March "12345DS.305".
        Return Store & prefix & "." & Hex(day.Month) & day.ToString("dd")
    End Function

    Private Function Line(ByVal day As Date) As String
        ' The sums written by AddStore for one day, in the export's column order, ending with a
        ' line feed.
        Return Store & "," & day.ToString("yyyyMMdd") & ",3,14.5000,1.4500" & vbLf
    End Function

    Private Function StatusOf(ByVal profile As Integer) As String
        ' Joins the statuses of all export dates in date order; two days both at 0 give "0,0".
        Return CStr(Scalar("SELECT string_agg(Status::text, ',' ORDER BY ExportDate) FROM tbXSLTTradingDayExportStatus WHERE EntityID = @p0 AND XSLTManagerID = @p1", Store, profile))
    End Function

    ''' <summary>One Server Manager pass of the due task; settings for the export folder and WinZip.</summary>
    Private Function Run(ByVal key As String, ByVal name As String, ParamArray args() As String) As Integer
        ' Exported files go under jde in this test's folder, and WinZipPath names the zip program.
        UseSettings("AutoStart" & key, "True", "Log" & key, "True", "JDEDir", Path.Combine(Folder, "jde"), "WinZipPath", "wzzip.exe")
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        ' args(0) is the task class; the remaining args follow the name, the two folders and
        ' "False".
        Return RunServerManager(Folder, TaskElement(args(0), key, {name, Folder, Folder, "False"}.Concat(args.Skip(1)).ToArray()))
    End Function

    ''' <summary>The store's files that XSLTExport zipped into Ready and moved to the dated Archive folder.</summary>
    Private Sub AssertZippedAndArchived()
        Dim jde = Path.Combine(Folder, "jde")
        Dim zip = Path.Combine(jde, "Ready", Store & "upf.zip")
        Assert.True(File.Exists(zip))
        Using archive = ZipFile.OpenRead(zip)
            ' The zip must hold yesterday's DS file and a SEM file, and nothing more.
            Assert.Equal({FileName("DS", Yesterday), FileName("SEM", Yesterday)}, archive.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        End Using
        ' Archived files go into a folder named for today, such as 2024_03_18.
        Dim archived = Path.Combine(jde, "Archive", Date.Today.ToString("yyyy_MM_dd"))
        Assert.Equal(Line(Yesterday), File.ReadAllText(Path.Combine(archived, FileName("DS", Yesterday))))
        ' No loose files may be left at the top of jde once zipping and archiving are done.
        Assert.Empty(Directory.GetFiles(jde))
    End Sub

    <Fact>
    Public Sub TaskXSLTExportsEachPendingProfileAndRecordsFailures()
        AddStore(Store, Zone, Yesterday)
        ' The second profile calls a procedure that does not exist, so its export must fail.
        Dim good = AddProfile("qryRENVATECXSLTExport_DailySales", Zone), bad = AddProfile("qryNoSuchProcedure" & Id, Zone)
        Try
            Assert.Equal(0, Run("XSLT", "XSLT" & Id, "TaskXSLT"))
        Finally
            ' The failing profile is deactivated even if the run throws, so later passes do not
            ' pick it up.
            Scalar("UPDATE tbXSLTManager SET Active = false WHERE XSLTManagerID = @p0", bad)
        End Try

        Assert.Equal("0", StatusOf(good))
        ' Status 0 is recorded for the good profile's day and 1 for the failing one.
        Assert.Equal("1", StatusOf(bad))
        ' Exactly one audit row names the failing profile by its id.
        Assert.Equal(1L, CLng(Scalar("SELECT count(*) FROM tbAuditLog WHERE Message LIKE @p0", "For export " & bad & ",%")))
        AssertZippedAndArchived()
    End Sub

    <Fact>
    Public Sub GenerateXSLTExportsRequestExportsThePendingDays()
        AddStore(Store, Zone, Yesterday)
        Dim profile = AddProfile("qryRENVATECXSLTExport_DailySales", Zone)
        ' Pending requests from other runs are set aside so this pass handles only the new one.
        Scalar("UPDATE tbServerRequest SET Status = 2 WHERE Status = 0")
        Dim request = CInt(Scalar("INSERT INTO tbServerRequest (RequestID) VALUES ('Generate_XSLT_Exports') RETURNING ServerRequestID"))

        Assert.Equal(0, Run("ServerRequests", "ServerRequests" & Id, "TaskServer"))

        Assert.Equal(ServerRequest_Status.Complete, CType(CInt(Scalar("SELECT Status FROM tbServerRequest WHERE ServerRequestID = @p0", request)), ServerRequest_Status))
        Assert.Equal("0", StatusOf(profile))
        AssertZippedAndArchived()
    End Sub

    ''' <summary>A definition stored as a user's new TaskXSLTExport stores it.</summary>
    Private Function Definition(ByVal profile As Integer, ByVal zones As List(Of Integer), ByVal settings As Action(Of XSLTExportTask)) As String
        ' The settings delegate changes the defaults before the definition is stored.
        Dim task As New XSLTExportTask With {.TaskName = "XSLTExport" & Id, .TaskDescription = "test export", .ExportDestination = Path.Combine(Folder, "out")}
        settings.Invoke(task)
        UseSettings()
        ' Constructing the task with the definition, one profile and the zones stores it under the
        ' task name.
        Dim created As New RENVATEC.Tasks.RENVATECTasks.TaskXSLTExport(task, Folder, Folder, False, True, New List(Of Integer) From {profile}, zones)
        Return task.TaskName
    End Function

    <Fact>
    Public Sub TaskXSLTExportWritesEachMissingDayWithItsConfirmation()
        Dim before = Yesterday.AddDays(-1)
        AddStore(Store, Zone, before, Yesterday)
        ' The profile has no zone; the zones reach the export only through the definition.
        Dim profile = AddProfile("qryRENVATECXSLTExport_DailySales", DBNull.Value)
        Dim name = Definition(profile, New List(Of Integer) From {Zone}, Sub(t)
                                                                               t.ExportMissingDays = True
                                                                               t.ConfirmationSuccess = True
                                                                               t.ConfirmationSuccessFileName = "<storeNum>OK.<m><dd>"
                                                                           End Sub)

        ' The three extra strings follow the name, folders and "False" as further constructor
        ' arguments.
        Assert.Equal(0, Run("XSLTExports", name, "TaskXSLTExport", "False", "", ""))

        Dim out = Path.Combine(Folder, "out")
        Assert.Equal(Line(before), File.ReadAllText(Path.Combine(out, FileName("DS", before))))
        Assert.Equal(Line(Yesterday), File.ReadAllText(Path.Combine(out, FileName("DS", Yesterday))))
        ' A confirmation file is written for each of the two days exported.
        Assert.True(File.Exists(Path.Combine(out, FileName("OK", before))) AndAlso File.Exists(Path.Combine(out, FileName("OK", Yesterday))))
        ' Both missing days end with status 0.
        Assert.Equal("0,0", StatusOf(profile))
    End Sub

    <Fact>
    Public Sub TaskXSLTExportFromTheQueueQueuesEachStoreOnce()
        AddStore(Store, Zone, Yesterday)
        ' Store + 1 is in Zone + 1 and has no trading days.
        AddStore(Store + 1, Zone + 1)
        ' Store is also put in Zone + 1, so it belongs to both listed zones.
        Scalar("INSERT INTO tbEntityZone (ZoneID, EntityID) VALUES (@p0, @p1)", Zone + 1, Store)
        ' Not before store close: the first two stores' trading days ended at midnight, the third's ends tonight.
        AddStore(Store + 2, Zone)
        ' Store and Store + 1 have a day today that started and ended at midnight; Store + 2's day
        ' ends at 23:59:59 tonight.
        Scalar("INSERT INTO tbMXDay (EntityID, CalendarDay, StartTime, EndTime) VALUES (@p0, @p3, @p4, @p4), (@p1, @p3, @p4, @p4), (@p2, @p3, @p4, @p5)", Store, Store + 1, Store + 2, Date.Today, Date.Today, Date.Today.AddDays(1).AddSeconds(-1))
        Dim name = Definition(AddProfile("qryRENVATECXSLTExport_DailySales", DBNull.Value), New List(Of Integer) From {Zone, Zone + 1}, Sub(t)
                                                                                                                                      ' Stores are queued with a 600 s delay and queue
                                                                                                                                      ' number 3, and no files are written in this pass.
                                                                                                                                      t.RunFromExportQueue = True
                                                                                                                                      t.DontRunBeforeStoreClose = True
                                                                                                                                      t.QueueMessageDelay = 600
                                                                                                                                      t.RunOnQueueNumber = 3
                                                                                                                                  End Sub)

        Assert.Equal(0, Run("XSLTExports", name, "TaskXSLTExport", "False", "", ""))

        ' Store, though in two zones, is queued once, as is Store + 1, each due more than 500 s
        ' ahead; Store + 2 is left out because its day is not yet closed.
        Assert.Equal(Store & ":3," & (Store + 1) & ":3", Scalar("SELECT string_agg(q.EntityID || ':' || q.QueueNumber, ',' ORDER BY q.EntityID) FROM tbExportQueue q JOIN tbTask t USING (TaskNameId) WHERE t.TaskName = @p0 AND q.DueTime > now() + interval '500 seconds'", name))
        ' Running from the queue writes nothing to the destination folder.
        Assert.False(Directory.Exists(Path.Combine(Folder, "out")))
    End Sub
End Class
