' Runs a configured data import over each file found for a source folder, writes the import log to
' an optional audit file, and can then auto-match unreconciled vendor invoices to purchase orders.
' The import settings are held on a wrapped DataImportTask that the properties read and write, and
' the database add, update and delete methods persist them. ProcessTask drives a run in this
' order: it marks the task running, creates the audit file, imports the files one at a time and
' flushes the log after each, then calls AutomatchSystem for invoice imports. AutomatchSystem
' loads credit memos and pairs each invoice with at most one purchase order, using a gross
' tolerance, entity, vendor, date, invoice number and an optional line check. Match then
' reconciles each pair. The shared _importLog collects messages from every stage and is emptied
' each time AppendAuditLog runs.
Imports Brinofen.Services.ImportService
Imports Brinofen.Services.EdiImportSourceProvider
Imports RENVATEC.Utilities
Imports Brinofen.Common
Imports Brinofen.Common.Utils
Imports Brinofen.Ordering.BusinessObjects
Imports Brinofen.Ordering.BusinessObjects.CreditMemo
Imports Brinofen.Ordering.Services.Interfaces
Imports Brinofen.Ordering.Services.Interfaces.CreditMemo

''' <summary>
''' Runs as a schedulable Task; almost every setting below is read from and written to
''' _dataImportTask rather than to fields of this class.
''' </summary>
Public Class TaskDataImport
    Inherits Task

    ''' <summary>
    ''' Holds messages from the import service, caught exceptions and automatch that are not yet
    ''' flushed; AppendAuditLog writes and then clears it.
    ''' </summary>
    Private _importLog As New List(Of String)
    Private _executionStartDate As Date

    Private _dataImportTask As Brinofen.BusinessObjects.DataImportTask
    Private _transactionSupplyOrderService As Brinofen.Ordering.Services.Interfaces.ITransactionSupplyOrderService
    Private _invoiceReconciliationService As Brinofen.Ordering.Services.Interfaces.IInvoiceReconciliationService
    Private _creditMemoService As Brinofen.Ordering.Services.Interfaces.CreditMemo.ICreditMemoService
    ''' <summary>
    ''' Kept apart from _dataImportTask; it starts empty and is replaced only by its setter or by
    ''' the loading constructor when preprocessing is on.
    ''' </summary>
    Private _dataImportXSLTList As New List(Of Brinofen.BusinessObjects.DataImportXSLT)

#Region " Properties "
    ''' <summary>
    ''' Full path of the current run's audit file; only GetAuditLogFilePath sets it, so appends
    ''' depend on CreateAuditLog having run first.
    ''' </summary>
    Private _auditLogFileName As String

    ''' <summary>
    ''' Enum-typed settings are stored as a Byte on the wrapped task; CByte raises OverflowException
    ''' for an enum value outside 0 to 255, and the getter casts the stored byte back without
    ''' checking that it names a defined member.
    ''' </summary>
    Public Property ImportType() As Brinofen.Services.ImportService.ImportType
        Get
            Return CType(_dataImportTask.ImportType, Brinofen.Services.ImportService.ImportType)
        End Get
        Set(ByVal Value As Brinofen.Services.ImportService.ImportType)
            _dataImportTask.ImportType = CByte(Value)
        End Set
    End Property
    Public Property ImportSourceType() As Brinofen.Services.ImportService.ImportSourceType
        Get
            Return CType(_dataImportTask.ImportSourceType, Brinofen.Services.ImportService.ImportSourceType)
        End Get
        Set(ByVal Value As Brinofen.Services.ImportService.ImportSourceType)
            _dataImportTask.ImportSourceType = CByte(Value)
        End Set
    End Property
    Public Property SourceFolder() As String
        Get
            Return _dataImportTask.SourceFolder
        End Get
        Set(ByVal Value As String)
            _dataImportTask.SourceFolder = Value
        End Set
    End Property
    Public Property SourceFileName() As String
        Get
            Return _dataImportTask.SourceFileName
        End Get
        Set(ByVal Value As String)
            _dataImportTask.SourceFileName = Value
        End Set
    End Property
    Public Property AuditLogFolder() As String
        Get
            Return _dataImportTask.AuditLogFolder
        End Get
        Set(ByVal Value As String)
            _dataImportTask.AuditLogFolder = Value
        End Set
    End Property
    Public Property AuditLogFileName() As String
        Get
            Return _dataImportTask.AuditLogFileName
        End Get
        Set(ByVal Value As String)
            _dataImportTask.AuditLogFileName = Value
        End Set
    End Property
    Public Property AuditLogLevel() As Brinofen.Services.ImportService.ImportLoggingLevel
        Get
            Return CType(_dataImportTask.AuditLogLevel, Brinofen.Services.ImportService.ImportLoggingLevel)
        End Get
        Set(ByVal Value As Brinofen.Services.ImportService.ImportLoggingLevel)
            _dataImportTask.AuditLogLevel = CByte(Value)
        End Set
    End Property
    Public Property DelimitedHasHeader() As Boolean
        Get
            Return _dataImportTask.DelimitedIncludesHeader
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.DelimitedIncludesHeader = Value
        End Set
    End Property
    Public Property DelimitedDelimiter() As String
        Get
            Return _dataImportTask.DelimitedDelimiter
        End Get
        Set(ByVal Value As String)
            _dataImportTask.DelimitedDelimiter = Value
        End Set
    End Property
    Public Property EdiMapping() As Brinofen.Services.EdiImportSourceProvider.EdiMapping
        Get
            Return CType(_dataImportTask.EdiMapping, Brinofen.Services.EdiImportSourceProvider.EdiMapping)
        End Get
        Set(ByVal Value As Brinofen.Services.EdiImportSourceProvider.EdiMapping)
            _dataImportTask.EdiMapping = CByte(Value)
        End Set
    End Property
    Public Property ImportMapSourceSystemID() As Long
        Get
            Return _dataImportTask.ImportMapSourceSystemID
        End Get
        Set(ByVal Value As Long)
            _dataImportTask.ImportMapSourceSystemID = Value
        End Set
    End Property
    Public Property ImportEntityID() As Long
        Get
            Return _dataImportTask.ImportEntityID
        End Get
        Set(ByVal Value As Long)
            _dataImportTask.ImportEntityID = Value
        End Set
    End Property
    Public Property ImportMapEntity() As Boolean
        Get
            Return _dataImportTask.ImportMapEntity
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapEntity = Value
        End Set
    End Property
    Public Property ImportMapEmployee() As Boolean
        Get
            Return _dataImportTask.ImportMapEmployee
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapEmployee = Value
        End Set
    End Property
    Public Property ImportMapJob() As Boolean
        Get
            Return _dataImportTask.ImportMapJob
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapJob = Value
        End Set
    End Property
    Public Property ImportMapSalesItem() As Boolean
        Get
            Return _dataImportTask.ImportMapSalesItem
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapSalesItem = Value
        End Set
    End Property
    Public Property ImportMapSalesItemGroup() As Boolean
        Get
            Return _dataImportTask.ImportMapSalesItemGroup
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapSalesItemGroup = Value
        End Set
    End Property
    Public Property ImportMapSalesItemDepartment() As Boolean
        Get
            Return _dataImportTask.ImportMapSalesItemDepartment
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapSalesItemDepartment = Value
        End Set
    End Property
    Public Property ImportMapSalesItemCategory() As Boolean
        Get
            Return _dataImportTask.ImportMapSalesItemCategory
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapSalesItemCategory = Value
        End Set
    End Property
    Public Property ImportMapItem() As Boolean
        Get
            Return _dataImportTask.ImportMapItem
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapItem = Value
        End Set
    End Property
    Public Property ImportMapItemGroup() As Boolean
        Get
            Return _dataImportTask.ImportMapItemGroup
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapItemGroup = Value
        End Set
    End Property
    Public Property ImportMapItemSubGroup() As Boolean
        Get
            Return _dataImportTask.ImportMapItemSubGroup
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.ImportMapItemSubGroup = Value
        End Set
    End Property
    Public Property ValidationMode As Boolean
        Get
            Return _dataImportTask.ValidationMode
        End Get
        Set(ByVal value As Boolean)
            _dataImportTask.ValidationMode = value
        End Set
    End Property
    Public Property PreprocessWithXSLT() As Boolean
        Get
            Return _dataImportTask.PreprocessWithXSLT
        End Get
        Set(ByVal Value As Boolean)
            _dataImportTask.PreprocessWithXSLT = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the list field itself, so entries added through this property are the same objects
    ''' WriteToDatabase later stamps with NameId.
    ''' </summary>
    Public Property DataImportXSLTList() As List(Of Brinofen.BusinessObjects.DataImportXSLT)
        Get
            Return _dataImportXSLTList
        End Get
        Set(ByVal value As List(Of Brinofen.BusinessObjects.DataImportXSLT))
            _dataImportXSLTList = value
        End Set
    End Property
    Public Property CSVFileSource As Boolean
        Get
            Return _dataImportTask.CSVFileSource
        End Get
        Set(value As Boolean)
            _dataImportTask.CSVFileSource = value
        End Set
    End Property
    Public Property Header As String
        Get
            Return _dataImportTask.Header
        End Get
        Set(value As String)
            _dataImportTask.Header = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Each service is resolved from the IoC container on first access and cached in its field, so
    ''' later reads on the same task reuse that instance.
    ''' </summary>
    Public ReadOnly Property TransactionSupplyOrderService As ITransactionSupplyOrderService
        Get
            If _transactionSupplyOrderService Is Nothing Then
                _transactionSupplyOrderService = Brinofen.Common.IoC.Resolve(Of Brinofen.Ordering.Services.Interfaces.ITransactionSupplyOrderService)()
            End If
            Return _transactionSupplyOrderService
        End Get
    End Property
    Public ReadOnly Property InvoiceReconciliationService As IInvoiceReconciliationService
        Get
            If _invoiceReconciliationService Is Nothing Then
                _invoiceReconciliationService = Brinofen.Common.IoC.Resolve(Of Brinofen.Ordering.Services.Interfaces.IInvoiceReconciliationService)()
            End If

            Return _invoiceReconciliationService
        End Get
    End Property
    Public ReadOnly Property CreditMemoService As ICreditMemoService
        Get
            If _creditMemoService Is Nothing Then
                _creditMemoService = Brinofen.Common.IoC.Resolve(Of Brinofen.Ordering.Services.Interfaces.CreditMemo.ICreditMemoService)()
            End If

            Return _creditMemoService
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' The parameterless and name-only constructors start from an empty DataImportTask, so every
    ''' setting keeps its default until it is assigned.
    ''' </summary>
    Public Sub New()

        _dataImportTask = New Brinofen.BusinessObjects.DataImportTask()

    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
        _dataImportTask = New Brinofen.BusinessObjects.DataImportTask()

    End Sub
    ''' <summary>
    ''' Builds the task from a stored definition: the base class receives the name, log path and
    ''' lock settings, and AutoMode and Description come from AutoStart and TaskDescription.
    ''' </summary>
    Public Sub New(ByVal importTask As Brinofen.BusinessObjects.DataImportTask, ByVal logPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean, ByVal addToDataBase As Boolean)
        MyBase.New(importTask.TaskName, logPath, lockFilePath, lockTask)
        _dataImportTask = importTask
        ' The XSLT list is taken over only when preprocessing is on; otherwise the field keeps the
        ' empty list it was initialised with.
        If importTask.PreprocessWithXSLT Then
            _dataImportXSLTList = importTask.DataImportXSLTList
        End If

        With importTask
            Me.AutoMode = .AutoStart

            Me.Description = .TaskDescription
        End With

        ' Persisting here assigns NameId; a failure is reported only through the Log call inside
        ' WriteToDatabase, because its Boolean result is not read here.
        If addToDataBase Then
            Me.WriteToDatabase()

        End If

    End Sub
#End Region
    ''' <summary>
    ''' The Finally at the end always flushes whatever is left in the log, and it marks the task
    ''' completed unless Status is already Err.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        Try
            ' Exit Sub inside this Try still runs the Finally below, which leaves the task in
            ' Err on this early-exit path.
            If Not Me.SetTaskRunning() Then
                Exit Sub
            End If
            ' The default user is read from configuration with 0 as the second argument; when the
            ' value is empty, the logon step is skipped.
            Dim sUser As String = Brinofen.Services.ConfigurationService.GetConfigurationString(Brinofen.BusinessObjects.ConfigurationEnum.TasksDefaultUser, 0)
            If Not String.IsNullOrEmpty(sUser) Then
                Brinofen.Services.UserService.LogonNonWeb(sUser)
            End If
            ' Must run before the first AppendAuditLog, because it sets _auditLogFileName and
            ' creates the empty file that the appends extend.
            Call CreateAuditLog()
            Dim importService As New Brinofen.Services.ImportService(_dataImportTask, Nothing, Me)

            ' Each returned file is imported through its own ExecuteDataImport call with a
            ' one-element array.
            Dim files As String() = importService.GetApplicableFiles(SourceFolder, SourceFileName)
            Dim importResult As Brinofen.BusinessObjects.ExecutionStatus = Nothing
            ' A file that throws has its exception logged and the loop carries on with the next
            ' file, and the log is flushed after every file so each file's lines reach the audit
            ' file in order.
            For Each file As String In files
                Try
                    importResult = importService.ExecuteDataImport(_importLog, New String() {file})
                Catch ex As Exception
                    _importLog.Add(String.Format("Task threw exception {0}", ex))
                Finally
                    Me.AppendAuditLog()
                End Try

            Next

            ' Automatch runs once, after all files are imported, and only for invoice imports with
            ' InternalAutomatch enabled.
            If Me.ImportType = Brinofen.Services.ImportService.ImportType.Invoices Then
                If Brinofen.Services.ConfigurationService.GetConfigurationBoolean(Brinofen.BusinessObjects.ConfigurationEnum.InternalAutomatch, 0) Then
                    Dim now As Date = Date.Now
                    ' The window reaches from three months before the current moment to 24 hours
                    ' after it, both at the current time of day.
                    Dim range As New Brinofen.Common.Utils.DateTimeRange(now.AddMonths(-3), now.AddDays(1))

                    ' Both results are wrapped in new Lists because AutomatchSystem removes
                    ' matched purchase orders as it goes.
                    Dim purchaseOrders As New List(Of PurchaseOrder)(TransactionSupplyOrderService.GetUnReconciledPurchaseOrders(0, 0, 0, range))
                    Dim invoices As New List(Of InvoiceReconciliation)(InvoiceReconciliationService.GetUnReconciledInvoices(Nothing, 0, range))

                    ' importResult holds only the result of the last file in the loop, so
                    ' IntegerReference2 reflects that file alone and not the whole run; with no
                    ' file imported there is no count.
                    AutomatchSystem(importResult?.IntegerReference2, purchaseOrders, invoices, range)
                End If
            End If 'Automatch Invoices Post Import if set and the import was invoices

        Catch ex As Exception
            ' Errors outside the per-file loop, including any in the automatch setup, are logged
            ' instead of propagating, so the Finally can still flush the log and close the task.
            _importLog.Add(String.Format("Task threw exception {0}", ex))
        Finally
            Me.AppendAuditLog()
            ' A task already in Err keeps that status; any other status is marked completed, even
            ' after an exception was logged above.
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try

    End Sub
    ''' <summary>
    ''' Does nothing when auditing is off; otherwise it resolves the path, then creates or truncates
    ''' the file and disposes the returned stream at once so AppendText can reopen it.
    ''' </summary>
    Private Sub CreateAuditLog()
        If Not ShouldAudit() Then
            Exit Sub
        End If
        GetAuditLogFilePath()
        System.IO.File.Create(_auditLogFileName).Dispose()
    End Sub
    Private Sub AppendAuditLog()
        ' An empty log needs no write, so the method returns before any file access.
        If Not _importLog.Any() Then
            Exit Sub
        End If

        ' The Finally clears the log even when auditing is off, so without an audit file the
        ' messages are dropped at each flush point instead of piling up.
        Try
            If Not ShouldAudit() Then
                Exit Sub
            End If

            ' AppendText opens the file for appending, and the Using closes it again after every
            ' flush.
            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(_auditLogFileName)
                For Each historyLine In _importLog
                    sw.WriteLine(historyLine)
                Next
            End Using
        Finally
            _importLog.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Auditing needs a level other than None plus both a folder and a file name; empty strings
    ''' count as missing.
    ''' </summary>
    Private Function ShouldAudit() As Boolean
        Return AuditLogLevel <> Brinofen.Services.ImportService.ImportLoggingLevel.None AndAlso _
                Not String.IsNullOrEmpty(AuditLogFolder) AndAlso _
                Not String.IsNullOrEmpty(AuditLogFileName)
    End Function
    Private Sub GetAuditLogFilePath()
        ' The configured file name first goes through FileUtility.ResolveFileNameTimeStamp, and
        ' only then is it joined to the folder.
        _auditLogFileName = System.IO.Path.Combine(Me.AuditLogFolder, Brinofen.Common.FileUtility.ResolveFileNameTimeStamp(Me.AuditLogFileName))
    End Sub
    ''' <summary>
    ''' Inserts the task definition, passing every setting in the order AddDataImport expects; the
    ''' returned id becomes NameId, and a value of zero or less is treated as failure.
    ''' </summary>
    Private Function WriteToDatabase() As Boolean
        Dim returnValue As Boolean = True
        Me.NameId = Brinofen.Services.TaskService.AddDataImport(Me.Name, _
                                                          Me.Description, _
                                                          Me.ImportType, _
                                                          Me.ImportSourceType, _
                                                          Me.SourceFolder, _
                                                          Me.SourceFileName, _
                                                          Me.AuditLogFolder, _
                                                          Me.AuditLogFileName, _
                                                          Me.AuditLogLevel, _
                                                          Me.AutoMode, _
                                                          Me.DelimitedHasHeader, _
                                                          Me.DelimitedDelimiter, _
                                                          Me.EdiMapping, _
                                                          Me.ImportMapSourceSystemID, _
                                                          Me.ImportEntityID, _
                                                          Me.ImportMapEntity, _
                                                          Me.ImportMapEmployee, _
                                                          Me.ImportMapJob, _
                                                          Me.ImportMapSalesItem, _
                                                          Me.ImportMapSalesItemGroup, _
                                                          Me.ImportMapSalesItemDepartment, _
                                                          Me.ImportMapSalesItemCategory, _
                                                          Me.ImportMapItem, _
                                                          Me.ImportMapItemGroup, _
                                                          Me.ImportMapItemSubGroup, _
                                                          Me.ValidationMode, _
                                                          PreprocessWithXSLT, _
                                                          DataImportXSLTList,
                                                          CSVFileSource, Header)
        If Me.NameId <= 0 Then
            'Failed to add task to Database 
            returnValue = False
            Me.Log(0, "Error: Failed to add Data Import task to the database")
        End If
        ' Each XSLT entry receives the NameId just returned, which links it to this task.
        If PreprocessWithXSLT Then
            For Each element As Brinofen.BusinessObjects.DataImportXSLT In _dataImportXSLTList
                element.TaskNameId = Me.NameId
            Next
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Sends the same settings in the same order as WriteToDatabase, keyed by the existing NameId;
    ''' a result of zero or less counts as failure and is logged.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        Dim returnValue As Boolean = True
        If Brinofen.Services.TaskService.UpdateDataImport(Me.NameId, _
                                                    Me.Name, _
                                                    Me.Description, _
                                                    Me.ImportType, _
                                                    Me.ImportSourceType, _
                                                    Me.SourceFolder, _
                                                    Me.SourceFileName, _
                                                    Me.AuditLogFolder, _
                                                    Me.AuditLogFileName, _
                                                    Me.AuditLogLevel, _
                                                    Me.AutoMode, _
                                                    Me.DelimitedHasHeader, _
                                                    Me.DelimitedDelimiter, _
                                                    Me.EdiMapping, _
                                                    Me.ImportMapSourceSystemID, _
                                                    Me.ImportEntityID, _
                                                    Me.ImportMapEntity, _
                                                    Me.ImportMapEmployee, _
                                                    Me.ImportMapJob, _
                                                    Me.ImportMapSalesItem, _
                                                    Me.ImportMapSalesItemGroup, _
                                                    Me.ImportMapSalesItemDepartment, _
                                                    Me.ImportMapSalesItemCategory, _
                                                    Me.ImportMapItem, _
                                                    Me.ImportMapItemGroup, _
                                                    Me.ImportMapItemSubGroup, _
                                                    Me.ValidationMode, _
                                                    PreprocessWithXSLT, _
                                                    DataImportXSLTList,
                                                     CSVFileSource, Header) <= 0 Then
            'Failed update task in Database 
            returnValue = False
            Me.Log(0, "Error: Failed to update Data Import task in the database")
        End If

        Return returnValue
    End Function
    ''' <summary>
    ''' Deletes the definition by NameId and Name; as with update, a result of zero or less is a
    ''' failure.
    ''' </summary>
    Public Function DeleteFromDatabase() As Boolean
        Dim returnValue As Boolean = True
        If Brinofen.Services.TaskService.DeleteDataImport(Me.NameId, Me.Name) <= 0 Then
            'Failed update task in Database 
            returnValue = False
            Me.Log(0, "Error: Failed to delete Data Import task in the database")

        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Takes invoices in list order, and each one claims the first remaining purchase order that
    ''' passes every check, so an earlier invoice can take an order that a later invoice would also
    ''' have fitted.
    ''' </summary>
    Private Sub AutomatchSystem(insertedRecords As Integer?, purchaseOrders As IList(Of PurchaseOrder), invoices As IList(Of InvoiceReconciliation), range As DateTimeRange)
        '- Retrieve PO, AP Invoices and Credit Memos for all the entities and vendors being automatched
        Dim entities As List(Of Long) = purchaseOrders.Select(Function(po) po.EntityId).Concat(invoices.Select(Function(i) i.EntityId)).Distinct().ToList()
        ' Like the entity list above, vendor ids are the distinct union from both lists; orders
        ' for entities 1 and 2 plus invoices for entities 2 and 3 give {1, 2, 3}.
        Dim vendors As List(Of Long) = purchaseOrders.Select(Function(po) po.VendorId).Concat(invoices.Select(Function(i) i.VendorId)).Distinct().ToList()

        'we need to retrieve the credit memos that were imported to see if we can apply them when matching invoices
        Dim transCreditMemos As IList(Of TransactionCreditMemo) = GetCreditMemos(entities, vendors, range)

        Dim _invoicesMatchedCount As Integer = 0
        ' Taken before the loop, this is the number of candidate invoices reported in the summary
        ' when no import count is available.
        Dim invoicesMatchCount As Integer = invoices.Count

        ' Tolerance and the two flags are read again from configuration for each invoice's entity,
        ' so different entities can follow different rules.
        Dim tolerance As Decimal = 0
        Dim lineitemsMatch As Boolean = False
        Dim invoiceDateMatch As Boolean = False
        'See what we matched based on Invoice entity vendor, and date
        For Each invoice As InvoiceReconciliation In invoices
            tolerance = Brinofen.Services.ConfigurationService.GetConfigurationDecimal(Brinofen.BusinessObjects.ConfigurationEnum.PriceTolerancePercentage, invoice.EntityId)
            lineitemsMatch = Brinofen.Services.ConfigurationService.GetConfigurationBoolean(Brinofen.BusinessObjects.ConfigurationEnum.AutoMatchLineItems, invoice.EntityId)
            invoiceDateMatch = Brinofen.Services.ConfigurationService.GetConfigurationBoolean(Brinofen.BusinessObjects.ConfigurationEnum.AutoMatchInvoiceDate, invoice.EntityId)
            Dim purchaseOrderIndex As Integer? = Nothing
            Dim totalCreditsApplied As Decimal = 0

            ' An invoice's credit memo is the first one whose invoice number matches
            ' case-insensitively and whose entity and vendor also match; its claim plus claim tax
            ' is added to the invoice gross before the tolerance test.
            Dim transCreditMemo As TransactionCreditMemo = transCreditMemos.FirstOrDefault(Function(cm) cm.InvoiceNumber.Equals(invoice.InvoiceNumber, StringComparison.InvariantCultureIgnoreCase) AndAlso cm.EntityID = invoice.EntityId AndAlso cm.VendorID = invoice.VendorId)
            If Not transCreditMemo Is Nothing Then
                totalCreditsApplied = transCreditMemo.ClaimAmount + transCreditMemo.ClaimTaxAmount
            End If

            ' For each order the checks run in this order: gross tolerance, then entity and
            ' vendor, invoice date, invoice number and line items; the first order that passes
            ' them all is matched and the loop stops.
            For i As Integer = 0 To purchaseOrders.Count - 1
                'compare the imported amount gross including the credit memo to the expectedgross amount with the tolerance
                Dim expectedgross As Decimal = purchaseOrders.Item(i).ExpectedAmountGross
                Dim grossDifferencePercentage As Decimal = 100
                If expectedgross <> 0 Then
                    ' For example, a gross of 103, a credit of 2 and an expected 100 give
                    ' (|103 + 2 - 100| / 100) * 100 = 5; with an expected gross of zero it stays at 100.
                    grossDifferencePercentage = (Math.Abs(invoice.TotalAmountGross + totalCreditsApplied - expectedgross) / expectedgross) * 100
                End If
                ' With a tolerance of 5, a difference of exactly 5 passes; only a larger
                ' difference skips the order.
                If grossDifferencePercentage > tolerance Then
                    Continue For
                End If

                ' The entity is compared with SupplyOrder.EntityID, not with the order's own
                ' EntityId that was used to build the entity list.
                If invoice.EntityId = purchaseOrders.Item(i).SupplyOrder.EntityID AndAlso invoice.VendorId = purchaseOrders.Item(i).VendorId Then
                    ' Only the date parts are compared, and an invoice without a date is compared
                    ' as the default Date value.
                    If invoiceDateMatch AndAlso invoice.InvoiceDate.GetValueOrDefault().Date <> purchaseOrders.Item(i).Date.Date Then
                        Continue For
                    End If
                    If invoice.InvoiceNumber.Equals(purchaseOrders.Item(i).InvoiceNumber, StringComparison.InvariantCultureIgnoreCase) Then
                        If lineitemsMatch AndAlso Not VerifyLineItemsMatch(purchaseOrders.Item(i), invoice, transCreditMemo) Then
                            Continue For
                        End If
                        ' The count and the removal below follow from choosing this order whether
                        ' or not Reconcile succeeds; a failure appears only as a log line written
                        ' by Match.
                        purchaseOrderIndex = i
                        _invoicesMatchedCount += 1
                        Match(purchaseOrders(i), invoice, transCreditMemo, String.Format("System automatched matched on {0}", DateTime.Now))
                        Exit For
                    End If
                End If
            Next
            ' Removing the matched order stops it from being paired with a later invoice, and
            ' removing the credit memo stops it from being applied twice.
            If purchaseOrderIndex.HasValue Then
                purchaseOrders.RemoveAt(purchaseOrderIndex.Value)
                If Not transCreditMemo Is Nothing Then
                    transCreditMemos.Remove(transCreditMemo)
                End If
                purchaseOrderIndex = Nothing
            End If
        Next

        ' With no import count, 3 matched out of 5 candidates logs "3 / 5 Vendor Invoice(s)
        ' Matched"; with a count, the imported and matched totals go on separate lines.
        If insertedRecords.HasValue Then
            Me._importLog.Add(String.Format("{0} Vendor Invoice(s) Imported", insertedRecords))
            _importLog.Add(String.Format("{0} Vendor Invoice(s) Matched", _invoicesMatchedCount))
        Else
            _importLog.Add(String.Format("{0} / {1} Vendor Invoice(s) Matched", _invoicesMatchedCount, invoicesMatchCount))
        End If
    End Sub
    ''' <summary>
    ''' Accepts only when both sides have the same number of lines and every invoice line finds an
    ''' order line for the same item whose quantity, unit price and, for taxable lines, tax all
    ''' agree.
    ''' </summary>
    Private Function VerifyLineItemsMatch(ByVal purchaseOrder As Brinofen.Ordering.BusinessObjects.PurchaseOrder, ByVal invoice As Brinofen.Ordering.BusinessObjects.InvoiceReconciliation, creditMemo As TransactionCreditMemo) As Boolean
        If purchaseOrder.SupplyOrder.TransactionSupplyOrderDetail.Count <> invoice.Detail.Count Then
            Return False
        End If

        ' A copy is used so that removing claimed order lines leaves the order's own collection
        ' unchanged and lets each order line satisfy only one invoice line.
        Dim supplyOrderDetails As List(Of Brinofen.Ordering.BusinessObjects.Ordering.TransactionSupplyOrderDetail) = New List(Of Brinofen.Ordering.BusinessObjects.Ordering.TransactionSupplyOrderDetail)(purchaseOrder.SupplyOrder.TransactionSupplyOrderDetail)
        'We will check for invoice detail matches in any order.
        For Each invoiceDetail As Brinofen.Ordering.BusinessObjects.InvoiceReconciliationDetail In invoice.Detail
            Dim invoiceDetailMatch As Boolean = False

            Dim supplyOrderDetailMatch As Brinofen.Ordering.BusinessObjects.Ordering.TransactionSupplyOrderDetail = Nothing
            ' The credit memo detail for the same item, if there is one, supplies the quantity to
            ' compare and the claimed quantity used in the tax adjustment.
            Dim cmDetail As TransactionCreditMemoDetails = If(creditMemo IsNot Nothing, creditMemo.TransactionCreditMemoDetails.FirstOrDefault(Function(cmd) cmd.ItemID = invoiceDetail.ItemId), Nothing)
            ' The loop does not stop at the first item match; every order line for this item is
            ' checked, and the last one seen is the one removed below.
            For Each supplyOrderDetail As Brinofen.Ordering.BusinessObjects.Ordering.TransactionSupplyOrderDetail In supplyOrderDetails
                If supplyOrderDetail.ItemID = invoiceDetail.ItemId Then
                    supplyOrderDetailMatch = supplyOrderDetail
                    invoiceDetailMatch = True
                    Dim qty As Integer = invoiceDetail.Quantity
                    If Not cmDetail Is Nothing Then
                        ' CInt rounds a fractional InvoicedQty to the nearest integer, with halves
                        ' going to the even number, so 2.5 becomes 2.
                        qty = CInt(cmDetail.InvoicedQty)
                    End If

                    If supplyOrderDetail.OrderedQuantity <> qty Then Return False
                    ' Unit prices must be exactly equal; the tolerance applies only to the invoice
                    ' total.
                    If supplyOrderDetail.PurchaseUnitPrice <> invoiceDetail.UnitPrice Then Return False
                    If supplyOrderDetail.IsTaxable Then
                        ' Here invoiceTax holds the order line's tax and cmTax holds the invoice
                        ' line's tax, raised by the per-unit order tax times the claimed quantity;
                        ' an order tax of 10 over 4 units is 2.5 per unit, so an invoice tax of 5
                        ' with 2 claimed gives 5 + 5 = 10 and passes.
                        Dim invoiceTax As Decimal = supplyOrderDetail.AmountTax
                        Dim cmTax As Decimal = invoiceDetail.TaxAmount
                        If cmDetail IsNot Nothing Then
                            Dim adjustTax As Decimal = invoiceTax / supplyOrderDetail.OrderedQuantity
                            cmTax += (adjustTax * cmDetail.ClaimQty)
                        End If
                        ' Both sides are rounded to 2 places with halves going away from zero, so
                        ' 0.125 and 0.13 compare as equal.
                        If Math.Round(invoiceTax, 2, MidpointRounding.AwayFromZero) <> Math.Round(cmTax, 2, MidpointRounding.AwayFromZero) Then Return False
                    End If
                End If
            Next
            ' An invoice line with no order line for the same item rejects the whole match.
            If Not invoiceDetailMatch Then Return False
            supplyOrderDetails.Remove(supplyOrderDetailMatch)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Reconciles one pair and records the outcome; exceptions are caught here so that one failed
    ''' reconcile does not stop the remaining invoices.
    ''' </summary>
    Private Sub Match(ByRef purchaseOrder As Brinofen.Ordering.BusinessObjects.PurchaseOrder, invoice As InvoiceReconciliation, creditMemo As TransactionCreditMemo, matchComment As String)
        Try
            ' AutoMatchCopyInvoicetoOIRComments is read for the invoice's entity and passed to
            ' Reconcile along with the comment and the credit memo.
            Dim automatchFlag As Boolean = Brinofen.Services.ConfigurationService.GetConfigurationBoolean(Brinofen.BusinessObjects.ConfigurationEnum.AutoMatchCopyInvoicetoOIRComments, invoice.EntityId)
            Dim reconcileResult As Integer = InvoiceReconciliationService.Reconcile(purchaseOrder, invoice, Date.Now, matchComment, creditMemo, False, TransactionSupplyOrderService, automatchFlag)
            Dim errorMessage As String = String.Empty
            ' Negative results are failure codes mapped to messages, and any negative value
            ' without its own case is reported as "Could not match"; zero or above counts as
            ' success.
            If reconcileResult < 0 Then
                Select Case reconcileResult
                    Case -1
                        errorMessage = "Purchase order has already been matched to an invoice"
                    Case -2
                        errorMessage = "Purchase order has already been matched to a credit memo"
                    Case -3
                        errorMessage = "Must match an invoice or credit memo to the order"
                    Case -4
                        errorMessage = "Purchase order not provided for match"
                    Case Else
                        errorMessage = "Could not match"
                End Select
                _importLog.Add(String.Format("{0} - Date: {1}, Order#: {2}", errorMessage, purchaseOrder.Date, purchaseOrder.OrderNumber))
            Else
                ' A success goes to the audit service as a Purchasing entry under the supply
                ' order's entity rather than to _importLog; CInt raises OverflowException for an
                ' entity id outside the Integer range, and the Catch below logs it.
                Dim message As String = String.Format("Invoice reconciliation updated - Date: {0}, Order#: {1}", purchaseOrder.Date, purchaseOrder.OrderNumber)
                'Audit a successful match
                Dim match_audit As New Brinofen.Services.AuditableItem(Brinofen.Services.AuditService.GetStandardAuditItem(Brinofen.BusinessObjects.AuditItem.AuditCategory.Purchasing, Brinofen.BusinessObjects.AuditItem.AuditEvent.InvoiceReconciliationUpdated, "Invoice reconciliation updated", message, CInt(purchaseOrder.SupplyOrder.EntityID), Nothing), Nothing)
                Brinofen.Services.AuditService.Audit(match_audit, False, Nothing)
            End If
        Catch ex As Exception
            _importLog.Add(String.Format("An error occurred during the reconciliation process - Date: {0}, Order#: {1}, Exception: {2}", purchaseOrder.Date, purchaseOrder.OrderNumber, ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Makes one service call per vendor, all with the same entity list and date range, and
    ''' concatenates the results; with no vendors it returns an empty list.
    ''' </summary>
    Private Function GetCreditMemos(entities As List(Of Long), vendors As List(Of Long), range As DateTimeRange) As List(Of Brinofen.Ordering.BusinessObjects.CreditMemo.TransactionCreditMemo)

        ' Entity ids are passed as one comma-joined string, so entities 5 and 12 become "5,12".
        Dim entityNumbers As String = String.Join(",", entities.Select(Function(e) e.ToString()).ToArray())
        Dim transCreditMemos As List(Of Brinofen.Ordering.BusinessObjects.CreditMemo.TransactionCreditMemo) = New List(Of Brinofen.Ordering.BusinessObjects.CreditMemo.TransactionCreditMemo)
        For Each vendorId As Long In vendors
            'no need to include closed invoice in the automatch only open invoices.
            transCreditMemos = transCreditMemos.Concat(CreditMemoService.ListForInvoiceReconciliation(False, vendorId, entityNumbers, range.Start, range.End)).ToList()
        Next
        Return transCreditMemos
    End Function
End Class
