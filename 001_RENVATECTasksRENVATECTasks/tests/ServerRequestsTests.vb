Imports RENVATEC.Generic.mod_RENVATEC_ServerRequest

''' <summary>TaskServer works the request rows a user leaves in tbServerRequest.</summary>
Public Class ServerRequestsTests
    ''' <summary>
    ''' This folder is also passed as TempReportFolder, so generated reports can be found per test.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' Random.Next excludes its upper bound, so the EntityID lies between 100000 and 899999 and
    ''' keeps this test's rows apart from others.
    ''' </summary>
    Private ReadOnly Entity As Integer = New Random().Next(100000, 900000)

    Public Sub New()
        ' Requests that earlier runs left pending are set aside.
        Scalar("UPDATE tbServerRequest SET Status = 2 WHERE Status = 0")
    End Sub

    ''' <summary>Runs one Server Manager pass of a due TaskServer; returns the exit code.</summary>
    Private Function RunServer(ParamArray settings() As String) As Integer
        ' Each pass uses a new task name, scheduled due now, with ServerRequests as the setting
        ' key.
        Dim name = "ServerRequests" & Guid.NewGuid().ToString("N")
        ' The caller's extra key/value pairs, such as SmtpPort, are appended after the fixed
        ' settings.
        UseSettings({"AutoStartServerRequests", "True", "LogServerRequests", "True", "TempReportFolder", Folder}.Concat(settings).ToArray())
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        Return RunServerManager(Folder, TaskElement("TaskServer", "ServerRequests", name, Folder, Folder, "False"))
    End Function

    ''' <summary>A pending request; returns its id.</summary>
    Private Shared Function Request(ByVal kind As String, ParamArray parameters() As Object) As Integer
        ' For two parameters this gives "Parameter1, Parameter2" and "@p1, @p2"; @p0 is kept for
        ' the request kind.
        Dim columns = String.Join(", ", parameters.Select(Function(p, i) "Parameter" & (i + 1)))
        Dim values = String.Join(", ", parameters.Select(Function(p, i) "@p" & (i + 1)))
        ' Every parameter is stored as text through Convert.ToString (10 becomes "10"); RETURNING
        ' hands back the new ServerRequestID.
        Return CInt(Scalar("INSERT INTO tbServerRequest (RequestID, SessionUserID, SessionUserName, " & columns & ") VALUES (@p0, 1, 'tester', " & values & ") RETURNING ServerRequestID",
                           {CObj(kind)}.Concat(parameters.Select(Function(p) CObj(Convert.ToString(p)))).ToArray()))
    End Function

    Private Shared Function StatusOf(ByVal id As Integer) As ServerRequest_Status
        Return CType(CInt(Scalar("SELECT Status FROM tbServerRequest WHERE ServerRequestID = @p0", id)), ServerRequest_Status)
    End Function

    <Fact>
    Public Sub WeeklyReturnBillsTheWeeksSales()
        ' Item sale lines count; a header, a payment and a reading of the week do not.
        Scalar("INSERT INTO tbPolledData (EntityID, RecordType, TransactionDate, Amount) VALUES (@p0, 'I', '2024-03-04 09:00', 100), (@p0, 'I', '2024-03-10 21:00', 50.5), (@p0, 'I', '2024-03-11 08:00', 7),
            (@p0, 'H', '2024-03-04 09:00', 100), (@p0, 'P', '2024-03-04 09:00', 100), (@p0, 'R', '2024-03-05 06:00', 1000)", Entity)
        ' Parameters in order: entity, fiscal year, week start, week end, period 10.
        Dim id = Request("Submit_Weekly_Return", Entity, "2024", "2024-03-04", "2024-03-10", 10)

        Assert.Equal(0, RunServer())

        Assert.Equal(ServerRequest_Status.Complete, StatusOf(id))
        Assert.Equal(150.5D, CDec(Scalar("SELECT SalesAmount FROM tbTransactionHOBilling WHERE EntityID = @p0 AND FiscalYear = '2024' AND PeriodNo = 10", Entity)))
    End Sub

    <Fact>
    Public Sub WeeklyInvoiceMailsTwoTaxInvoicesOrFailsWithNoOneToSendTo()
        ' The second store gets no notification address, so its invoice has nobody to go to.
        Dim other = Entity + 1
        ' Fee 1 is at 5%, fee 2 at 2%, each taxed at 10%: on sales of 1000 that gives 50 + 5 = 55
        ' and 20 + 2 = 22.
        Scalar("UPDATE tbFee SET Rate = CASE FeeID WHEN 1 THEN 5 ELSE 2 END, TaxRate = 10 WHERE FeeID IN (1, 2)")
        Scalar("INSERT INTO tbEntity (EntityID, Entity) VALUES (@p0, @p1), (@p2, 'Other')", Entity, "Store " & Entity, other)
        ' ExecuteScalar returns the id of the first inserted row; the second store's row is
        ' assumed to be billing + 1.
        Dim billing = CInt(Scalar("INSERT INTO tbTransactionHOBilling (EntityID, FiscalYear, PeriodNo, EndDate, SalesAmount) VALUES (@p0, '2024', 11, '2024-03-17', 1000), (@p1, '2024', 11, '2024-03-17', 1000) RETURNING TransactionHOBillingID", Entity, other))
        Dim address = "invoices" & Entity & "@store.test"
        ' Only Entity gets a tax-invoice address.
        Scalar("INSERT INTO tbAutoNotification (NoticeTypeID, EntityID, EmailAddress) VALUES (@p0, @p1, @p2)", CInt(Brinofen.BusinessObjects.AutoNotification.AutoNotificationType.MF_Tax_Invoice), Entity, address)
        Dim mailed = Request("Submit_Weekly_Invoice", Entity, "2024", "2024-03-11", "2024-03-17", 11, billing)
        Dim unmailed = Request("Submit_Weekly_Invoice", other, "2024", "2024-03-11", "2024-03-17", 11, billing + 1)

        Using mail As New MailServer
            ' The pass sends mail to the local MailServer through the SmtpPort setting.
            Assert.Equal(0, RunServer("SmtpPort", mail.Port.ToString()))

            Assert.Equal(ServerRequest_Status.Complete, StatusOf(mailed))
            Assert.Equal(ServerRequest_Status.Failed, StatusOf(unmailed))
            ' The mailed bill's InvoiceStatus becomes 1, and the unmailed one stays 0.
            Assert.Equal(1, CInt(Scalar("SELECT InvoiceStatus FROM tbTransactionHOBilling WHERE TransactionHOBillingID = @p0", billing)))
            Assert.Equal(0, CInt(Scalar("SELECT InvoiceStatus FROM tbTransactionHOBilling WHERE TransactionHOBillingID = @p0", billing + 1)))
            Dim message = mail.MailsTo(address).Single()
            Assert.Contains("Remittance Invoice Details for Week Ending: 17-Mar-2024", message)
            ' Counts attachments by the occurrences of "filename=": the split gives one more piece
            ' than there are matches.
            Assert.Equal(2, message.Split({"filename="}, StringSplitOptions.None).Length - 1)
        End Using
        ' PDFs are read as text and kept only when they name this store, since other tests write
        ' into the same pattern.
        Dim pdfs = Directory.GetFiles(Folder, "RENVATEC_Report_TaxInvoice_*.pdf").Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains("Store " & Entity)).ToList()
        Assert.Equal(2, pdfs.Count)
        Assert.Contains(pdfs, Function(t) t.StartsWith("%PDF-1.4") AndAlso t.Contains("Management Fee | 2024-03-17 | 1000.00 | 50.00 | 5.00 | 55.00"))
        Assert.Contains(pdfs, Function(t) t.Contains("Marketing Fee | 2024-03-17 | 1000.00 | 20.00 | 2.00 | 22.00"))
    End Sub

    <Fact>
    Public Sub ClearingOnHandValuesKeepsWhatEachItemHeld()
        ' Item 2 of Entity already holds nothing, and Entity + 1's item must keep its 3.
        Scalar("INSERT INTO tbEntityItem (EntityID, ItemID, OnHandQty, OnHandValue) VALUES (@p0, 1, 5, 12.5), (@p0, 2, 0, 0), (@p1, 1, 3, 3)", Entity, Entity + 1)
        ' Parameters: entity, date, 7, user, comment, then reason 2.
        Dim id = Request("ClearOnHandValuesForAStore", Entity, "2024-04-01", 7, "tester", "before stock take", 2)

        Assert.Equal(0, RunServer())

        Assert.Equal(ServerRequest_Status.Complete, StatusOf(id))
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbEntityItem WHERE EntityID = @p0 AND OnHandQty <> 0", Entity)))
        Assert.Equal(3D, CDec(Scalar("SELECT OnHandQty FROM tbEntityItem WHERE EntityID = @p0", Entity + 1)))
        ' The first adjustment row keeps item 1's quantity and value from before clearing, with
        ' the request's comment and reason.
        Assert.Equal("1|5.0000|12.5000|before stock take|2", Scalar("SELECT ItemID || '|' || OnHandQtyBefore || '|' || OnHandValueBefore || '|' || Comment || '|' || ReasonID FROM tbInventoryAdjustment WHERE EntityID = @p0", Entity))
    End Sub

    <Fact>
    Public Sub MonthlyOrderFileIsImportedWholeOrNotAtAll()
        Dim good = Path.Combine(Folder, "order.csv"), bad = Path.Combine(Folder, "bad.csv")
        ' The good file adds up to 4 + 2.5 = 6.5.
        File.WriteAllLines(good, {Entity & ",11,4", Entity & ",12,2.5"})
        ' The bad file's second line has "x" as its item, so the whole file must be refused, its
        ' valid first line included.
        File.WriteAllLines(bad, {Entity & ",13,1", Entity & ",x,1"})
        ' The third request points at a file that does not exist.
        Dim imported = Request("Import_Monthly_Order", good), refused = Request("Import_Monthly_Order", bad), missing = Request("Import_Monthly_Order", Path.Combine(Folder, "none.csv"))

        Assert.Equal(0, RunServer())

        Assert.Equal(ServerRequest_Status.Complete, StatusOf(imported))
        Assert.Equal(ServerRequest_Status.Failed, StatusOf(refused))
        Assert.Equal(ServerRequest_Status.Failed, StatusOf(missing))
        Assert.Equal(6.5D, CDec(Scalar("SELECT sum(Quantity) FROM tbHOOrderDetail WHERE EntityID = @p0", Entity)))
        ' Not even a header row of the refused file may remain.
        Assert.Equal(0, CInt(Scalar("SELECT count(*) FROM tbHOOrder WHERE FileName = @p0", bad)))
    End Sub
End Class
