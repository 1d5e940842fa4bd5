' Polls a data directory for ARTS POSLog XML files, turns each file's transactions into sales and
' speed-of-service records, and queues those records for the polled POS of the store they belong
' to. ProcessTask loops until cancelled. Each pass calls Process, which runs
' ProcessTranExportXmlFiles and purges old files from the Archive and Error subfolders only when
' that pass handled every waiting file. A file is moved to Archive when all its transactions went
' through and to Error otherwise. The entity found for each transaction is kept in _entityId, and
' SendMessage reads that field to find the POS, so it may only run after the field is set. The
' task's settings are added, updated and deleted through TaskService.
Option Explicit On
Imports System.Collections
Imports System.IO
Imports Brinofen.Common
Imports Brinofen.Common.Exceptions
Imports Brinofen.ARTS
Imports Brinofen.ARTS.Exceptions
Imports RENVATEC.Utilities
Imports Brinofen.Services

Public Class TaskARTSImport
    Inherits Task
    ''' <summary>
    ''' Created on the first send and reused for every later message, so the queue number is read
    ''' only at that point.
    ''' </summary>
    Private _mySalesQueue As Mx.MessageQueuing.Queues.MxMessageQueue(Of Mx.Services.BaseSystem.Queues.mxPolledData_Message)
    Private Const _posType As String = "ARTS"
    ''' <summary>
    ''' Set by SendMessage from the POS found for the current entity and sent with each queued
    ''' message.
    ''' </summary>
    Private _pollPosId As Integer
    ''' <summary>
    ''' Entity of the transaction being handled. It is written per transaction and read by
    ''' SendMessage and by the error log.
    ''' </summary>
    Private _entityId As Integer
    Public DataDirectory As String
    Public FileMask As String
    Public MessageQueueNumber As Integer
    Public ArchiveDaysBeforeObsolete As Integer
    Public ErrorDaysBeforeObsolete As Integer
    ''' <summary>
    ''' Upper limit of files handled in one pass. With 0, no file is read and every pass that finds
    ''' files reports itself incomplete.
    ''' </summary>
    Public NumberOfFilesPerProcess As Integer
    ''' <summary>
    ''' Pause after each file, as TransactionProcessDelay is the pause after each transaction. Both
    ''' go to Thread.Sleep, so they are in milliseconds.
    ''' </summary>
    Public FileProcessDelay As Integer
    Public TransactionProcessDelay As Integer
    Public DBProcessDelay As Integer
    Public CompressArchiveTLD As Boolean
    ''' <summary>
    ''' Id returned by WriteToDatabase when the constructor adds the task; it stays 0 otherwise.
    ''' </summary>
    Public taskId As Integer = 0
    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.new(name)
    End Sub

    ''' <summary>
    ''' Copies every setting onto the task and logs the start once the debug level is set. Unless
    ''' addToDatabase is False, it then saves the task straight away through WriteToDatabase.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal logPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean, ByVal description As String, ByVal dataDirectory As String, ByVal runAsync As Boolean, ByVal autoStart As Boolean, ByVal logLevel As Integer, ByVal fileMask As String, ByVal archiveDaysBeforeObsolete As Integer, ByVal errorDaysBeforeObsolete As Integer, ByVal numberOfFilesPerProcess As Integer, ByVal fileProcessDelay As Integer, ByVal transactionProcessDelay As Integer, ByVal dBProcessDelay As Integer, ByVal compressArchiveTLD As Boolean, Optional ByVal messageQueueNumber As Integer = 1, Optional ByVal logEnabled As Boolean = True, Optional ByVal addToDatabase As Boolean = True)
        MyBase.New(name, logPath, lockFilePath, lockTask)
        Me.Description = description
        Me.DataDirectory = dataDirectory
        Me.MessageQueueNumber = messageQueueNumber
        Me.FileMask = fileMask
        Me.ArchiveDaysBeforeObsolete = archiveDaysBeforeObsolete
        Me.ErrorDaysBeforeObsolete = errorDaysBeforeObsolete
        Me.NumberOfFilesPerProcess = numberOfFilesPerProcess
        Me.FileProcessDelay = fileProcessDelay
        Me.TransactionProcessDelay = transactionProcessDelay
        Me.DBProcessDelay = dBProcessDelay
        Me.CompressArchiveTLD = compressArchiveTLD
        Me.RunAsync = runAsync
        Me.AutoMode = autoStart
        Me.LogDebugLevel = logLevel
        Me.LogEnabled = logEnabled
        'THIS WILL LOG THE DEBUG LEVELS
        Me.LogStart() 'needs debug level
        If addToDatabase Then
            Me.taskId = Me.WriteToDatabase()
        End If
    End Sub
    'Task Base Functions
    Public Overrides Sub ProcessTask()
        ' There is no Catch here, so an exception that gets past Process ends the loop. Exit Sub
        ' inside the Try still runs the Finally, so SetTaskCompleted is reached unless the status
        ' is Err.
        Try
            'If this task is already running then exit
            If Me.SetTaskRunning() = False Then Exit Sub
            ' Reset only once. After the first pass, the field keeps the entity of the last
            ' transaction handled, and that is the value Process passes on.
            _entityId = 0
            While Me.Cancelled = False
                'Process Data
                Process(_entityId)
                'Give the machine a break 
                System.Threading.Thread.Sleep(1000)
            End While
        Finally
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try

    End Sub

    ''' <summary>
    ''' Old files are purged only when the pass reported that nothing was left over. A file utility
    ''' failure is logged, and the loop moves on to the next pass.
    ''' </summary>
    Private Sub Process(ByVal entityId As Integer)
        Try
            If Me.ProcessTranExportXmlFiles(entityId) = True Then
                Dim SourceDir As String = Path.Combine(DataDirectory, "Archive")
                FileUtility.DeleteArchivedFiles(SourceDir, ArchiveDaysBeforeObsolete)
                SourceDir = Path.Combine(DataDirectory, "Error")
                FileUtility.DeleteArchivedFiles(SourceDir, ErrorDaysBeforeObsolete)
            End If
        Catch ex As MxFileUtilityException
            MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred ProcessTranExportXmlFiles. Exception: {0}", ex.ToString)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Handles at most NumberOfFilesPerProcess files. It returns True only when no files were found
    ''' or the limit covered all of them. For example, 25 files with a limit of 10 gives a total of
    ''' 10 and a result of False, so Process skips cleanup for that pass.
    ''' </summary>
    Private Function ProcessTranExportXmlFiles(ByVal entityID As Integer) As Boolean
        Dim myFiles As System.IO.FileInfo() = FileUtility.GetFileList(DataDirectory, FileMask)

        If myFiles Is Nothing OrElse myFiles.Length <= 0 Then
            Return True
        End If

        Dim total As Integer = myFiles.Length
        Dim completed As Boolean = True

        If total > NumberOfFilesPerProcess Then
            total = NumberOfFilesPerProcess
            completed = False
        End If

        For iFile As Integer = 0 To total - 1
            Me.SetStatusMsg(String.Format("Processing file {0} of {1}", iFile + 1, total))
            Dim success As Boolean = True

            Try
                Dim fileName As String = myFiles(iFile).FullName
                ' entityID holds the value _entityId had when this pass started, and it is the
                ' same for every file in the pass. Each transaction below looks up its own entity
                ' from its store number.
                Dim posLogTransactions As POSLogType = New TransactionsXML(fileName, entityID).ProcessExport()
                'POSLogTransactions will perform syntax validation on the POSLog node in the XML data when executing the ProcessExport.
                If Not (posLogTransactions Is Nothing) Then
                    If Not posLogTransactions.Transaction Is Nothing Then
                        For Each salesRecord As POSLogTransaction In posLogTransactions.Transaction
                            If Not salesRecord Is Nothing Then
                                ' A failure in one transaction is logged and marks the whole file
                                ' as failed. The remaining transactions are still processed, and
                                ' records already queued stay queued.
                                Try
                                    ' Declared As Object, so StoreNumber, EntityId, SalesList and
                                    ' the other members are bound late, at run time.
                                    Dim myTranLoader As Object = New ARTSTransactionRecords(salesRecord)
                                    _entityId = Mx.Services.EntityService.GetEntityIDByStoreNumber(myTranLoader.StoreNumber)
                                    If _entityId <= 0 Then
                                        ' This exception is caught by the per-transaction handler
                                        ' below, not by the file-level ArtsInvalidEntityException
                                        ' handler.
                                        Throw New ArtsInvalidEntityException(String.Format("Invalid Entity Id for store {0}.", myTranLoader.StoreNumber), _entityId)
                                    End If
                                    myTranLoader.EntityId = _entityId 'set here once we've validated the entity id
                                    myTranLoader.GetTransactionRecords()

                                    If myTranLoader.SalesList.Count > 0 Then
                                        ' SendMessage throws when the entity has no POS, which
                                        ' fails this transaction in the same way.
                                        SendMessage(myTranLoader.SalesList)
                                    End If

                                    If myTranLoader.SpeedOfService.Count > 0 Then
                                        SendMessage(myTranLoader.SpeedOfService)
                                    End If

                                Catch ex As Exception
                                    MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred transferring transaction records for EntityID:[{0}]. Filename:[{1}]. Exception: {2}", _entityId, fileName, ex.ToString)
                                    success = False
                                End Try
                                ' Runs after every non-null transaction, whether it succeeded or
                                ' not.
                                System.Threading.Thread.Sleep(TransactionProcessDelay)
                            End If
                        Next
                    End If
                End If
            Catch ex As ArtsFileProcessException
                ' The specific ARTS handlers must stay ahead of the general Exception handler,
                ' which takes anything else raised outside the per-transaction block.
                MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred processing xml file, invalid EntityID. Exception: {0}", ex.ToString)
                success = False
            Catch ex As ArtsInvalidEntityException
                MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred initialising xml import, invalid EntityID. Exception: {0}", ex.ToString)
                success = False
            Catch ex As ArtsXmlException
                MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred validating xml file. Exception: {0}", ex.ToString)
                success = False
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred processing xml data. Exception: {0}", ex.ToString)
                success = False
            Finally
                ' Move File to archive 
                If success Then
                    ' The Finally runs whatever happened above, so every handled file is moved to
                    ' Archive on success and to Error otherwise.
                    FileUtility.ArchiveFile(myFiles(iFile), Path.Combine(DataDirectory, "Archive"))
                Else
                    FileUtility.ArchiveFile(myFiles(iFile), Path.Combine(DataDirectory, "Error"))
                End If
            End Try

            ' The pause between files also applies after a failed file.
            System.Threading.Thread.Sleep(FileProcessDelay)

        Next

        Me.SetStatusMsg("Completed")

        Return completed
    End Function

#Region "ARTS DB Processing"

    Private Sub SendMessage(ByVal transactionRecords As SalesMainDetailList)
        ' The POS is looked up by the current _entityId. If there is none, the records are logged,
        ' not queued, and the exception marks the file as failed.
        Dim pollPos = Mx.Services.PollPOSService.GetPollPOSByEntityID(_entityId, Nothing)
        If pollPos Is Nothing Then
            MxLogger.LogMessage(MxLogger.LogCategory.RENVATECTasks _
                , MxLogger.EventId.TaskFailed, MxLogger.LogPriority.LogDebug, System.Diagnostics.TraceEventType.[Error] _
                , "ARTSEntity : GetPollPOS" _
                , Nothing _
                , "No POS entry for entityID:[{0}] Data File Path:[{1}] Message Queue Number:[{2}]" _
                , New Object() {_entityId, DataDirectory, MessageQueueNumber})
            Throw New ArtsInvalidEntityException(String.Format("No POS entry for entity {0}.", _entityId), _entityId)
        End If
        ' Kept in the field and sent with the message built below.
        _pollPosId = pollPos.PollPOSID
        ' The list is prepared in this order (version number, sales main ids, then parent ids)
        ' before it is converted to a DataSet.
        transactionRecords.SetVersionNumber(0)
        transactionRecords.SetSalesMainId()

        transactionRecords.UpdateParentId()
        Dim salesDataSet As DataSet = transactionRecords.ToDataSet()
        ' Created lazily, once per task instance, with the queue number in effect at that moment.
        ' Later changes to MessageQueueNumber do not reach it.
        If _mySalesQueue Is Nothing Then
            _mySalesQueue = New Mx.MessageQueuing.Queues.MxMessageQueue(Of Mx.Services.BaseSystem.Queues.mxPolledData_Message)(Mx.MessageQueuing.Queues.MxQueueType.Default, MessageQueueNumber)
        End If
        ' Each message carries the DataSet, the fixed type ARTS, the POS id and the queue's own
        ' Database value.
        _mySalesQueue.Send(New Mx.Services.BaseSystem.Queues.mxPolledData_Message(salesDataSet, _posType, _pollPosId, _mySalesQueue.Database), "AutoGenerated")
    End Sub

#End Region

#Region "Database"
    ''' <summary>
    ''' Adds the settings through TaskService, passing the three flags as 1 or 0, and keeps the
    ''' returned id in NameId. A value of 0 or less is logged as a failure but is still returned.
    ''' </summary>
    Public Function WriteToDatabase() As Integer
        Me.NameId = TaskService.AddARTS(Me.Name, Me.Description, Me.DataDirectory, Me.FileMask, Me.MessageQueueNumber, Me.LogDebugLevel, IIf(Me.LogEnabled, 1, 0), IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), ArchiveDaysBeforeObsolete, ErrorDaysBeforeObsolete, NumberOfFilesPerProcess, FileProcessDelay, TransactionProcessDelay, DBProcessDelay, CompressArchiveTLD)
        If Me.NameId <= 0 Then
            Me.Log(0, "Error: Failed to add ARTS task to the database")
        End If
        Return Me.NameId
    End Function

    ''' <summary>
    ''' Relies on NameId having been set earlier, for example by WriteToDatabase. It returns False
    ''' and logs when the service returns 0 or less.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        Dim retVal As Boolean = True
        If TaskService.UpdateARTS(Me.NameId, Me.Name, Me.Description, Me.DataDirectory, Me.FileMask, Me.MessageQueueNumber, Me.LogDebugLevel, IIf(Me.LogEnabled, 1, 0), IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), ArchiveDaysBeforeObsolete, ErrorDaysBeforeObsolete, NumberOfFilesPerProcess, FileProcessDelay, TransactionProcessDelay, DBProcessDelay, CompressArchiveTLD) <= 0 Then
            retVal = False
            Me.Log(0, "Error: Failed to update ARTS task in the database")
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Deletes by NameId and Name. A service result of 0 or less gives False and a log entry.
    ''' </summary>
    Public Function DeleteFromDatabase() As Boolean
        Dim retVal As Boolean = True
        If TaskService.DeleteARTS(Me.NameId, Me.Name) <= 0 Then
            retVal = False
            Me.Log(0, "Error: Failed to delete ARTS task in the database")
        End If
        Return retVal
    End Function
#End Region
End Class
