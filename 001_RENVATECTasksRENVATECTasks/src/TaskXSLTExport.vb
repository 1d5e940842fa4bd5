' Runs one configured XSLT export task in one of two ways: it queues one export request per
' eligible entity, or it gathers XSLT manager IDs and entities and hands them to the XSLT service
' in a single call. Settings arrive from an XSLTExportTask through the full constructor, which
' copies them into public fields and can insert the task into the database, storing the new id on
' both NameId and the source task. ProcessTask picks its path from the source task's
' RunFromExportQueue flag. Both paths filter entities through ProcessEntity and drop duplicates.
' UpdateDatabase and DeleteFromDatabase persist later edits by NameId, and a successful update
' copies the fields back onto the source task.
Imports System.Threading
Imports Brinofen.Services
Imports Brinofen.Configuration
Imports System.Data.SqlClient
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.General
Imports System.Messaging
Imports System.Collections.Generic
Imports Brinofen.BusinessObjects
Imports Brinofen.Exports.Interfaces
Imports Brinofen.Common
Public Class TaskXSLTExport
    Inherits Task

#Region "Data Members"

    ''' <summary>
    ''' XSLTManagerID values from the task's detail rows, in the order returned. Initialise creates
    ''' this list and only the direct path fills it, so it stays Nothing in queue mode.
    ''' </summary>
    Private _xsltManagerIDList As List(Of Long)

    ''' <summary>
    ''' Ids of entities that passed ProcessEntity, each held at most once even when the entity
    ''' belongs to several zones. It is rebuilt on every ProcessTask call.
    ''' </summary>
    Private _entityList As List(Of Long)
    ''' <summary>
    ''' Source settings object, set only by the XSLTExportTask constructor. ProcessTask and a
    ''' successful UpdateDatabase dereference it, so instances built by the other constructors must
    ''' not reach those calls.
    ''' </summary>
    Private _exportTask As XSLTExportTask


    ''' <summary>
    ''' These public settings mirror the source task. ProcessTask reads the run mode and the
    ''' store-close rule from the source task, not from these fields, so edits here take effect
    ''' there only after a successful UpdateDatabase.
    ''' </summary>
    Public ExportDestination As String
    Public ExportMissingDays As Boolean
    Public Concatenation As Boolean
    Public ConcatenationXSLTManagerID As Long
    Public ConcatenationFileName As String
    Public Compression As Boolean
    Public CompressionFileName As String
    Public ConfirmationSuccess As Boolean
    Public ConfirmationSuccessFileName As String
    Public ConfirmationError As Boolean
    Public ConfirmationErrorFileName As String
    Public CreateEmptyFiles As Boolean
    Public ArchiveAfterSent As Boolean
    Public ExportAllPendingDays As Boolean = True
    Public CombineEntity As Boolean = False
    Public ExportStartDate As Date
    Public ExportEndDate As Date
    Public UseManagerFrequency As Boolean = True
    Public ConcatenateAll As Boolean
    Public ConcatenateAllXSLTManagerID As Long
    Public ConcatenateAllFileName As String
    Public CompressAll As Boolean
    Public CompressAllFileName As String
    Public ExportCurrentDay As Boolean
    Public OverwriteExistingFiles As Boolean
    Public PeriodEndDateInFileName As Boolean
    Public WebService As Boolean
    Public WebServiceType As Integer
    Public QueueMessageType As Short
    Public QueueMessageRetries As Short
    Public QueueMessageRetryInterval As Integer
    Public QueueMessageDelay As Integer
    Public RunFromExportQueue As Boolean
    Public ExportDateRangeType As Short
    Public ValidateExportRule As Boolean
    Public ExportRuleName As String
    Public OverwriteQueueMessage As Boolean
    Public ExportNonTradingDay As Boolean
    Public DontRunBeforeStoreClose As Boolean
    Public AvailableInMxConnect As Boolean
    Public RunOnQueueNumber As Integer
    Public QueueMessagePriority As Integer
    Public PerformValidationBeforeQueueMessageCreated As Boolean
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal name As String, ByVal logPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean)
        MyBase.New(name, logPath, lockFilePath, lockTask)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns Name alone, without the description or the database id.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Copies every setting from the source task, then inserts the task when addToDatabase is set.
    ''' WriteToDatabase's success flag is discarded here, so a failed insert shows only in the log
    ''' and as a non-positive NameId.
    ''' </summary>
    Public Sub New(ByVal ExportTask As XSLTExportTask, ByVal LogPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean, ByVal addToDatabase As Boolean, Optional ExportTaskDetails As List(Of Integer) = Nothing, Optional ExportTaskZones As List(Of Integer) = Nothing)
        MyBase.New(ExportTask.TaskName, LogPath, lockFilePath, lockTask)
        _exportTask = ExportTask
        AutoMode = _exportTask.AutoStart
        Description = _exportTask.TaskDescription

        ExportDestination = _exportTask.ExportDestination
        ExportMissingDays = _exportTask.ExportMissingDays
        Concatenation = _exportTask.Concatenation
        ConcatenationFileName = _exportTask.ConcatenationFileName
        ConcatenationXSLTManagerID = _exportTask.ConcatenationXSLTManagerID
        Concatenation = _exportTask.Concatenation
        Compression = _exportTask.Compression
        CompressionFileName = _exportTask.CompressionFileName
        ConfirmationSuccess = _exportTask.ConfirmationSuccess
        ConfirmationSuccessFileName = _exportTask.ConfirmationSuccessFileName
        ConfirmationError = _exportTask.ConfirmationError
        ConfirmationErrorFileName = _exportTask.ConfirmationErrorFileName
        CreateEmptyFiles = _exportTask.CreateEmptyFiles
        ArchiveAfterSent = _exportTask.ArchiveAfterSent
        ExportAllPendingDays = _exportTask.ExportAllPendingDays
        ' The manager frequency is forced on whenever all pending days are exported. For example,
        ' UseManagerFrequency False with ExportAllPendingDays True yields True. This derived value
        ' is not among the settings written to the database.
        UseManagerFrequency = (_exportTask.UseManagerFrequency Or _exportTask.ExportAllPendingDays)
        CombineEntity = _exportTask.CombineEntity
        ConcatenateAll = _exportTask.ConcatenateAll
        ConcatenateAllFileName = _exportTask.ConcatenateAllFileName
        ConcatenateAllXSLTManagerID = _exportTask.ConcatenateAllXSLTManagerID
        CompressAll = _exportTask.CompressAll
        CompressAllFileName = _exportTask.CompressAllFileName
        ExportCurrentDay = _exportTask.ExportCurrentDay
        OverwriteExistingFiles = _exportTask.OverwriteExistingFiles
        PeriodEndDateInFileName = _exportTask.PeriodEndDateInFilename
        QueueMessageType = _exportTask.QueueMessageType
        QueueMessageRetries = _exportTask.QueueMessageRetry
        QueueMessageRetryInterval = _exportTask.QueueMessageRetryInterval
        QueueMessageDelay = _exportTask.QueueMessageDelay
        RunFromExportQueue = _exportTask.RunFromExportQueue
        ExportDateRangeType = _exportTask.ExportDateRangeType
        ValidateExportRule = _exportTask.ValidateExportRule
        ExportRuleName = _exportTask.ExportRuleName
        OverwriteQueueMessage = _exportTask.OverwriteQueueMessage
        ExportNonTradingDay = _exportTask.ExportNonTradingDay
        DontRunBeforeStoreClose = _exportTask.DontRunBeforeStoreClose
        RunOnQueueNumber = _exportTask.RunOnQueueNumber
        AvailableInMxConnect = _exportTask.AvailableInMxConnect
        QueueMessagePriority = _exportTask.QueueMessagePriority
        PerformValidationBeforeQueueMessageCreated = _exportTask.PerformValidationBeforeQueueMessageCreated

        ' The insert runs last so that every field it persists has already been copied from the
        ' source task.
        If addToDatabase Then WriteToDatabase(ExportTaskDetails, ExportTaskZones)

    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' The Finally block calls SetTaskCompleted on every path but the early exit when
            ' SetTaskRunning returns False, which leaves the task in Err. This includes queue
            ' mode, which never calls SetTaskRunning.
            If _exportTask.RunFromExportQueue Then
                ' Queue mode: if the resolver returns Nothing, nothing is queued and the Finally
                ' check still runs.
                Dim exportQueue As IExportsQueue = IoC.Resolve(Of IExportsQueue)()
                If exportQueue IsNot Nothing Then
                    ' Zones linked to this task by NameId. Every entity of every zone is checked,
                    ' and the Contains test stops an entity shared by two zones from being queued
                    ' twice.
                    Dim tasks = TaskService.GetXSLTExportZones(NameId)
                    _entityList = New List(Of Long)
                    If tasks IsNot Nothing Then

                        For Each row As DataRow In tasks.Tables(0).Rows
                            For Each e As EntityZone In EntityZoneService.ListEntityByZoneID(CType(row("ZoneID"), Integer))
                                If ProcessEntity(e.EntityID, _exportTask) AndAlso Not _entityList.Contains(e.EntityID) Then
                                    _entityList.Add(e.EntityID)
                                    ' Requests one run per entity instead of exporting here.
                                    ' TaskNameId must fit in a Short, because CShort raises an
                                    ' OverflowException for larger values.
                                    exportQueue.RunExportTaskFromExportQueue(CShort(_exportTask.TaskNameId), e.EntityID)
                                End If
                            Next e

                        Next row
                    End If
                End If
            Else
                If Not SetTaskRunning() Then
                    Exit Sub
                End If

                ' Order matters on the direct path: Initialise creates the two lists that the load
                ' methods append to, and the service call then receives both lists plus this task
                ' instance.
                Initialise()

                'To build a list of XSLTManager entries
                LoadXSLTExportDefintions()

                LoadXSLTExportEntities()

                'Execute
                Mx.Services.XSLTService.ExecuteXSLTExport(_exportTask, _xsltManagerIDList, _entityList, Nothing, Me, True, Nothing, Nothing)
            End If
        Finally
            ' An exception from either path still passes through this check before it propagates.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try

    End Sub

    ''' <summary>
    ''' Only when the task's DontRunBeforeStoreClose is set does this compare the clock time of the
    ''' entity's local time with the clock time of the end that GetForCalendarDay yields for today.
    ''' An earlier local time rejects the entity. For example, 14:00 against an end of 22:00 returns
    ''' False, while 23:00 returns True. Dates are ignored, so with an end of 02:00 a local time of
    ''' 03:00 passes.
    ''' </summary>
    Private Function ProcessEntity(ByVal entityId As Long, task As XSLTExportTask) As Boolean
        Dim currentDateTime As Date = EntityService.GetLocalEntityTime(entityId)
        Dim todaysStartTime As Date = DateTime.Now '<-- this is some value not checked when calling GetForCalendarDay
        Dim todaysEndTime As Date
        'true if there is a movexday for that calendar day or else
        'a default of 2 AM Entity local time
        MXDayService.GetForCalendarDay(entityId, currentDateTime.Date, todaysStartTime, todaysEndTime, Nothing)
        If task.DontRunBeforeStoreClose AndAlso currentDateTime.TimeOfDay < todaysEndTime.TimeOfDay Then
            Return False
        End If
        Return True
    End Function


#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Fresh lists on each direct run, so ids from an earlier run never carry over.
    ''' </summary>
    Private Sub Initialise()
        _xsltManagerIDList = New List(Of Long)
        _entityList = New List(Of Long)
    End Sub


    ''' <summary>
    ''' Reads XSLTManagerID from the first table only, keeping any duplicate ids as returned. A
    ''' Nothing result leaves the list empty.
    ''' </summary>
    Private Sub LoadXSLTExportDefintions()

        Dim xsltDetails As DataSet = TaskService.GetXSLTExportDetails(NameId)
        If xsltDetails IsNot Nothing Then
            For Each row As DataRow In xsltDetails.Tables(0).Rows
                _xsltManagerIDList.Add(CLng(row("XSLTManagerID")))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks the zones the same way as queue mode, but only collects ids for the single
    ''' ExecuteXSLTExport call instead of queuing a request per entity.
    ''' </summary>
    Private Sub LoadXSLTExportEntities()
        Dim xsltZones As DataSet = TaskService.GetXSLTExportZones(NameId)
        If xsltZones IsNot Nothing Then
            For Each row As DataRow In xsltZones.Tables(0).Rows
                For Each e As EntityZone In EntityZoneService.ListEntityByZoneID(CInt(row("ZoneID")))
                    If ProcessEntity(e.EntityID, _exportTask) AndAlso Not _entityList.Contains(e.EntityID) Then _entityList.Add(e.EntityID)
                Next e

            Next
        End If
    End Sub

    ''' <summary>
    ''' Inserts the task with every persisted setting plus the detail and zone id lists, each turned
    ''' into one string by SplitIds with a comma separator. The returned id becomes NameId and is
    ''' copied to the source task even when it is zero or negative, which is the failure case that
    ''' gets logged.
    ''' </summary>
    Private Function WriteToDatabase(ByVal exportTaskDetails As List(Of Int32), ByVal exportTaskZones As List(Of Int32)) As Boolean

        Dim success As Boolean = True

        Dim exportDetails As String = ExtensionMethods.EnumerableExtensions.SplitIds(exportTaskDetails, ",")
        Dim exportZones As String = ExtensionMethods.EnumerableExtensions.SplitIds(exportTaskZones, ",")

        ' Perform the database write operation
        NameId = TaskService.AddXSLTExport(Name, Description, ExportDestination, ExportMissingDays,
                                            Concatenation, ConcatenationXSLTManagerID, ConcatenationFileName,
                                            Compression, CompressionFileName, ConfirmationSuccess,
                                            ConfirmationSuccessFileName, ConfirmationError, ConfirmationErrorFileName,
                                            CreateEmptyFiles, ArchiveAfterSent, AutoMode,
                                            ConcatenateAll, ConcatenateAllXSLTManagerID, ConcatenateAllFileName,
                                            CompressAll, CompressAllFileName, exportDetails, exportZones,
                                            ExportCurrentDay, OverwriteExistingFiles, PeriodEndDateInFileName, QueueMessageType, QueueMessageDelay, QueueMessageRetries, QueueMessageRetryInterval,
                                            RunFromExportQueue, ExportDateRangeType, ValidateExportRule, ExportRuleName, OverwriteQueueMessage, ExportNonTradingDay,
                                            DontRunBeforeStoreClose, AvailableInMxConnect, CombineEntity, RunOnQueueNumber, QueueMessagePriority, PerformValidationBeforeQueueMessageCreated)
        If NameId <= 0 Then
            success = False
            Log(0, "Error: Failed to add XSLT Export task to the database")
        End If

        _exportTask.TaskNameId = NameId

        Return success
    End Function

    ''' <summary>
    ''' Updates the row keyed by NameId with the same setting list as the insert. A result of zero
    ''' or less counts as failure and leaves the source task untouched.
    ''' </summary>
    Public Function UpdateDatabase(ByVal exportTaskDetails As List(Of Int32), ByVal exportTaskZones As List(Of Int32)) As Boolean

        Dim success As Boolean = True
        Dim exportDetails As String = ExtensionMethods.EnumerableExtensions.SplitIds(exportTaskDetails, ",")
        Dim exportZones As String = ExtensionMethods.EnumerableExtensions.SplitIds(exportTaskZones, ",")

        If TaskService.UpdateXSLTExport(NameId, Name, Description, ExportDestination, ExportMissingDays,
                                        Concatenation, ConcatenationXSLTManagerID, ConcatenationFileName, Compression,
                                        CompressionFileName, ConfirmationSuccess, ConfirmationSuccessFileName,
                                        ConfirmationError, ConfirmationErrorFileName, CreateEmptyFiles,
                                        ArchiveAfterSent, AutoMode,
                                        ConcatenateAll, ConcatenateAllXSLTManagerID, ConcatenateAllFileName,
                                        CompressAll, CompressAllFileName, exportDetails, exportZones,
                                        ExportCurrentDay, OverwriteExistingFiles, PeriodEndDateInFileName, QueueMessageType, QueueMessageDelay, QueueMessageRetries, QueueMessageRetryInterval,
                                        RunFromExportQueue, ExportDateRangeType, ValidateExportRule, ExportRuleName, OverwriteQueueMessage, ExportNonTradingDay,
                                        DontRunBeforeStoreClose, AvailableInMxConnect, CombineEntity, RunOnQueueNumber, QueueMessagePriority, PerformValidationBeforeQueueMessageCreated) <= 0 Then
            success = False
            Log(0, "Error: Failed to update XSL Export task in the database")
        Else
            'Make sure the values are also in the exportTask for validations 
            With _exportTask
                ' Copying back keeps the source task, which ProcessTask and ProcessEntity read, in
                ' step with the saved row.
                .TaskName = Name
                .TaskDescription = Description
                .ExportDestination = ExportDestination
                .ExportMissingDays = ExportMissingDays
                .Concatenation = Concatenation
                .ConcatenationXSLTManagerID = ConcatenationXSLTManagerID
                .ConcatenationFileName = ConcatenationFileName
                .Compression = Compression
                .CompressionFileName = CompressionFileName
                .ConfirmationSuccess = ConfirmationSuccess
                .ConfirmationSuccessFileName = ConfirmationSuccessFileName
                .ConfirmationError = ConfirmationError
                .ConfirmationErrorFileName = ConfirmationErrorFileName
                .CreateEmptyFiles = CreateEmptyFiles
                .ArchiveAfterSent = ArchiveAfterSent
                .AutoStart = AutoMode
                .ConcatenateAll = ConcatenateAll
                .ConcatenateAllFileName = ConcatenateAllFileName
                .ConcatenateAllXSLTManagerID = ConcatenateAllXSLTManagerID
                .CompressAll = CompressAll
                .CompressAllFileName = CompressAllFileName
                .ExportCurrentDay = ExportCurrentDay
                .OverwriteExistingFiles = OverwriteExistingFiles
                .PeriodEndDateInFilename = PeriodEndDateInFileName
                .QueueMessageType = QueueMessageType
                .QueueMessageDelay = QueueMessageDelay
                .QueueMessageRetry = QueueMessageRetries
                .QueueMessageRetryInterval = QueueMessageRetryInterval
                .RunFromExportQueue = RunFromExportQueue
                .ExportDateRangeType = ExportDateRangeType
                .ValidateExportRule = ValidateExportRule
                .ExportRuleName = ExportRuleName
                .OverwriteQueueMessage = OverwriteQueueMessage
                .ExportNonTradingDay = ExportNonTradingDay
                .DontRunBeforeStoreClose = DontRunBeforeStoreClose
                .AvailableInMxConnect = AvailableInMxConnect
                .CombineEntity = CombineEntity
                .RunOnQueueNumber = RunOnQueueNumber
                .QueueMessagePriority = QueueMessagePriority
                .PerformValidationBeforeQueueMessageCreated = PerformValidationBeforeQueueMessageCreated
            End With
        End If
        Return success
    End Function

    ''' <summary>
    ''' Deletes by NameId and Name. A result of zero or less is logged and returned as False, and
    ''' the fields and source task are left unchanged either way.
    ''' </summary>
    Public Function DeleteFromDatabase() As Boolean

        Dim success As Boolean = True

        If TaskService.DeleteXSLTExport(NameId, Name) <= 0 Then
            success = False
            Log(0, "Error: Failed to delete XSLT Export task in the database")
        End If
        Return success
    End Function

#End Region

End Class
