Imports Brinofen.BusinessObjects
Imports Brinofen.Services.ImportService
Imports RENVATEC.Tasks.RENVATECTasks

''' <summary>Data imports saved in the database, run by the Server Manager, and the invoice auto-match.</summary>
Public Class DataImportTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own folder.
    ''' That folder holds the source files, the audit log and the Archive and Error subfolders, so
    ''' no test sees another's files.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' Random.Next excludes its upper bound, so the id is from 100000 to 899999. Rows and files
    ''' carry this id, and every query filters on it to keep this run's rows apart from others in
    ''' the shared tables.
    ''' </summary>
    Private ReadOnly Entity As Integer = New Random().Next(100000, 900000)

    ''' <summary>Saves an import task (as TaskDataImport does when added to the database) and schedules it.</summary>
    Private Function SavedTask(ByVal type As ImportType, ByVal source As ImportSourceType, ByVal hasHeader As Boolean, ByVal mask As String, Optional ByVal xslt As String = Nothing, Optional ByVal sourceFolder As String = Nothing) As XElement
        ' The GUID in "N" format is 32 hex digits with no dashes, so each saved task, and the
        ' schedule row keyed on its name, is new every time.
        Dim name = "DataImport" & Guid.NewGuid().ToString("N")
        ' SourceFolder falls back to the test folder unless a caller overrides it. The audit log
        ' always goes to audit.log in the test folder, which the tests read back.
        Dim settings As New DataImportTask With {.TaskName = name, .TaskDescription = name, .ImportType = type, .ImportSourceType = source, .SourceFolder = If(sourceFolder, Folder),
            .SourceFileName = mask, .AuditLogFolder = Folder, .AuditLogFileName = "audit.log", .AuditLogLevel = ImportLoggingLevel.Summary,
            .DelimitedIncludesHeader = hasHeader, .DelimitedDelimiter = ",", .PreprocessWithXSLT = xslt IsNot Nothing}
        ' The XSLT list and PreprocessWithXSLT are both driven by whether xslt was passed, so the
        ' flag is set only when a stylesheet is present.
        If xslt IsNot Nothing Then settings.DataImportXSLTList.Add(New DataImportXSLT With {.XSLT = xslt})
        UseSettings("AutoStartDataImports", "True")
        ' The constructor is what saves the task. A NameId above zero is the only check that the
        ' save worked before the schedule row is added.
        Assert.True(New TaskDataImport(settings, Folder, "", False, True).NameId > 0)
        ' This must follow the save, because qryRENVATECTask_GetTask finds the TaskNameId by name.
        ' NextStart = now() makes the task due on the next Server Manager pass.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)
        Return TaskElement("TaskDataImport", "DataImports", name, Folder, "", "False", "False")
    End Function

    ''' <summary>
    ''' True only when the source file has left the folder and exactly one file exists anywhere
    ''' under Archive, in any subfolder. Directory.GetFiles throws if Archive was never created, so
    ''' a missing archive fails the test by exception rather than by returning False.
    ''' </summary>
    Private Function Archived(ByVal name As String) As Boolean
        Return Not File.Exists(Path.Combine(Folder, name)) AndAlso Directory.GetFiles(Path.Combine(Folder, "Archive"), "*", SearchOption.AllDirectories).Length = 1
    End Function

    <Fact>
    Public Sub ImportsADelimitedFileWithAHeaderAndArchivesIt()
        ' The header names the columns, so the two data rows map by name. Lines end in a bare LF.
        File.WriteAllText(Path.Combine(Folder, "staff.csv"), "LastName,EmployeeNumber,EntityID" & vbLf & "Lee,E1," & Entity & vbLf & "Ng,E2," & Entity & vbLf)
        Assert.Equal(0, RunServerManager(Folder, SavedTask(ImportType.Employees, ImportSourceType.Delimited, True, "*.csv")))

        ' string_agg ordered by EmployeeNumber turns the two rows into one string to compare. It
        ' also shows that both rows landed under the store id taken from the file.
        Assert.Equal("E1 Lee,E2 Ng", Scalar("SELECT string_agg(EmployeeNumber || ' ' || LastName, ',' ORDER BY EmployeeNumber) FROM tbImportEmployees WHERE EntityID = @p0", Entity))
        Assert.True(Archived("staff.csv"))
        Assert.Contains("2 row(s) read, 2 Employees record(s) added", File.ReadAllText(Path.Combine(Folder, "audit.log")))
    End Sub

    <Fact>
    Public Sub ImportsAnXmlFileThroughTheTasksStylesheet()
        ' For each product, the stylesheet makes a Row. EntityID comes from the parent catalogue's
        ' store attribute, Code from sku, Description from the text and UnitCost from cost. For
        ' example, the first product gives Code A1, Description Flour and UnitCost 2.50.
        Dim xslt = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:template match='/'><Rows>" &
                   "<xsl:for-each select='//product'><Row EntityID='{../@store}' Code='{@sku}'><Description><xsl:value-of select='.'/></Description>" &
                   "<UnitCost><xsl:value-of select='@cost'/></UnitCost></Row></xsl:for-each></Rows></xsl:template></xsl:stylesheet>"
        File.WriteAllText(Path.Combine(Folder, "items.xml"), "<catalogue store='" & Entity & "'><product sku='A1' cost='2.50'>Flour</product><product sku='B2' cost='0.75'>Salt</product></catalogue>")
        ' hasHeader is False because the XML goes through the stylesheet, not the delimited
        ' reader. The mask items*.xml matches items.xml.
        Assert.Equal(0, RunServerManager(Folder, SavedTask(ImportType.Customer_Item, ImportSourceType.Xml, False, "items*.xml", xslt)))

        ' UnitCost comes back with four decimals, so the 2.50 in the file reads as 2.5000 and 0.75
        ' as 0.7500.
        Assert.Equal("A1 Flour 2.5000,B2 Salt 0.7500", Scalar("SELECT string_agg(Code || ' ' || Description || ' ' || UnitCost, ',' ORDER BY Code) FROM tbImportCustomer_Item WHERE EntityID = @p0", Entity))
        Assert.True(Archived("items.xml"))
    End Sub

    <Fact>
    Public Sub AFileWithABadRowIsNotImportedAndGoesToError()
        ' The first row is valid. The second has "seven" where the hours number belongs.
        File.WriteAllText(Path.Combine(Folder, "hours.txt"), Entity & ",E1,2024-03-01,COOK,7.5" & vbLf & Entity & ",E2,2024-03-01,COOK,seven" & vbLf)
        ' A file that fails to import still lets the Server Manager exit with 0.
        Assert.Equal(0, RunServerManager(Folder, SavedTask(ImportType.LabourHours, ImportSourceType.Delimited, False, "*.txt")))

        ' Not even the valid first row is saved: the file is imported whole or not at all.
        Assert.Equal(0L, Scalar("SELECT count(*) FROM tbImportLabourHours WHERE EntityID = @p0", Entity))
        ' The rejected file goes under Error with a suffix added after "hours_". The pattern
        ' allows any suffix and any subfolder.
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "Error"), "hours_*.txt", SearchOption.AllDirectories))
        ' The audit line names both the file and the failing row.
        Assert.Contains("hours.txt: not imported: row 2:", File.ReadAllText(Path.Combine(Folder, "audit.log")))
    End Sub

    <Fact>
    Public Sub AMissingSourceFolderIsReportedInTheAuditFile()
        ' The source folder does not exist. The run still returns 0, and the failure shows up only
        ' in the audit file.
        Assert.Equal(0, RunServerManager(Folder, SavedTask(ImportType.Employees, ImportSourceType.Delimited, True, "*.csv", sourceFolder:=Path.Combine(Folder, "missing"))))

        Assert.Contains("Task threw exception", File.ReadAllText(Path.Combine(Folder, "audit.log")))
    End Sub

    ''' <summary>An order of 10 x 9.50 (+5.00 tax) at the test's store from vendor 77 with the invoice number it was received with.</summary>
    Private Function Order(ByVal invoiceNumber As String) As Integer
        ' The order has vendor 77 and the given invoice number, and the function returns its
        ' iTransaction_num. With one line of 10 × 9.50 = 95 plus 5 tax, the order totals 100,
        ' which is the basis for the tolerance checks.
        Dim id = CInt(Scalar("INSERT INTO tbTransactionSupplyOrder (EntityID, VendorID, iEntry_dt, InvoiceNumber) VALUES (@p0, 77, now(), @p1) RETURNING iTransaction_num", Entity, invoiceNumber))
        Scalar("INSERT INTO tbTransactionSupplyOrderDetail (iTransaction_num, ItemID, Quantity, UnitCost, IsTaxable, AmountTax) VALUES (@p0, 5, 10, 9.50, true, 5)", id)
        Return id
    End Function

    ''' <summary>
    ''' InternalAutomatch is global (EntityID 0), so it is deleted before the insert to leave only
    ''' one row however many tests call this. The tolerance of 2 percent and line-item matching are
    ''' set only for this test's store.
    ''' </summary>
    Private Sub AutoMatchOn()
        Scalar("DELETE FROM tbConfiguration WHERE ConfigurationKey = 'InternalAutomatch' AND EntityID = 0")
        Scalar("INSERT INTO tbConfiguration VALUES ('InternalAutomatch', 0, '1')")
        Scalar("INSERT INTO tbConfiguration VALUES ('PriceTolerancePercentage', @p0, '2'), ('AutoMatchLineItems', @p0, '1')", Entity)
    End Sub

    <Fact>
    Public Sub ImportedInvoicesAreMatchedToTheirOrdersWithinThePriceTolerance()
        AutoMatchOn()
        ' The two orders differ only in invoice number, so each imported invoice can pair with
        ' just one of them.
        Dim matching = Order("INV-" & Entity), mismatch = Order("INV2-" & Entity)
        ' EntityID VendorID InvoiceNumber InvoiceDate TotalAmountGross ItemID Quantity UnitPrice TaxAmount; 101 is within 2% of 100, 120 is not.
        File.WriteAllText(Path.Combine(Folder, "invoices.csv"), String.Format("{0},77,inv-{0},,101,5,10,9.50,5" & vbLf & "{0},77,INV2-{0},,120,5,10,9.50,5" & vbLf, Entity))
        ' Both invoices match their orders line for line (10 × 9.50 with 5 tax). The first is 101
        ' against an order total of 100, inside the 2% limit of 102. It is also written with a
        ' lower-case "inv-" and is still expected to match. The second, at 120, is 20% over and
        ' must stay unmatched.
        Assert.Equal(0, RunServerManager(Folder, SavedTask(ImportType.Invoices, ImportSourceType.Delimited, False, "*.csv")))

        ' The order is linked to a reconciliation row, and that row has a ReconciledDate.
        Assert.NotNull(Scalar("SELECT r.ReconciledDate FROM tbInvoiceReconciliation r JOIN tbTransactionSupplyOrder o ON o.InvoiceReconciliationID = r.InvoiceReconciliationID WHERE o.iTransaction_num = @p0", matching))
        ' DBNull shows that the over-tolerance order was never linked to any invoice.
        Assert.Equal(DBNull.Value, Scalar("SELECT InvoiceReconciliationID FROM tbTransactionSupplyOrder WHERE iTransaction_num = @p0", mismatch))
        ' Exactly one reconciliation audit row exists for the store, for the single match.
        Assert.Equal(1L, Scalar("SELECT count(*) FROM tbAuditLog WHERE Source = 'InvoiceReconciliationUpdated' AND Value1 = @p0", Entity))
        Dim audit = File.ReadAllText(Path.Combine(Folder, "audit.log"))
        Assert.Contains("2 Vendor Invoice(s) Imported", audit)
        ' (?m) makes ^ match at each line start. Only a line starting with a positive count of
        ' matched invoices passes.
        Assert.Matches("(?m)^[1-9][0-9]* Vendor Invoice\(s\) Matched", audit)
    End Sub

    <Fact>
    Public Sub WithNoFilesOpenInvoicesAreStillMatched()
        AutoMatchOn()
        Dim matching = Order("E" & Entity)
        ' This open invoice has the order's own number and a total of 100, equal to the order's 95
        ' + 5.
        Dim invoice = CInt(Scalar("INSERT INTO tbInvoiceReconciliation (EntityID, VendorID, InvoiceNumber, InvoiceDate, TotalAmountGross) VALUES (@p0, 77, @p1, now(), 100) RETURNING InvoiceReconciliationID", Entity, "E" & Entity))
        Scalar("INSERT INTO tbInvoiceReconciliationDetail (InvoiceReconciliationID, ItemID, Quantity, UnitPrice, TaxAmount) VALUES (@p0, 5, 10, 9.50, 5)", invoice)
        ' No files are written, so the import itself finds nothing. The match must still run
        ' against the invoice already in the database.
        Assert.Equal(0, RunServerManager(Folder, SavedTask(ImportType.Invoices, ImportSourceType.Delimited, False, "*.csv")))

        ' The order now points at the pre-existing invoice's id.
        Assert.Equal(invoice, Scalar("SELECT InvoiceReconciliationID FROM tbTransactionSupplyOrder WHERE iTransaction_num = @p0", matching))
        Assert.Contains("Vendor Invoice(s) Matched", File.ReadAllText(Path.Combine(Folder, "audit.log")))
    End Sub
End Class
