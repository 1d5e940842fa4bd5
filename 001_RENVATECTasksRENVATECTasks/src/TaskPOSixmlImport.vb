' Polls a data directory for POSixml files and hands each one to a POSixmlPolling object, which,
' per its own comment, validates the file, updates the database and sends a POS update message.
' ProcessTask loops until cancelled, pausing a second between passes. Each pass runs Process,
' which calls ProcessTranExportXmlFiles and purges old files from the Archive and Error subfolders
' only when every waiting file was handled. A file goes to Archive, with CompressArchiveTLD passed
' along, when processing raised nothing, and to Error otherwise. Settings, including the two pay
' types given to the processor, are stored through TaskService.
Option Explicit On
Imports System.IO
Imports Brinofen.Common
Imports Brinofen.Common.Exceptions
Imports RENVATEC.Utilities
Imports Brinofen.Polling.POSixml
Imports Brinofen.Services

Public Class TaskPOSixmlImport
    Inherits Task
    Public DataDirectory As String
    Public FileMask As String
    Public MessageQueueNumber As Integer
    Public ArchiveDaysBeforeObsolete As Integer
    Public ErrorDaysBeforeObsolete As Integer
    Public NumberOfFilesPerProcess As Integer
    Public FileProcessDelay As Integer
    Public TransactionProcessDelay As Integer
    Public CompressArchiveTLD As Boolean

    ''' <summary>
    ''' Passed to POSixmlPolling for each file and saved with the task's settings.
    ''' </summary>
    Public GiftCardSalePayType As Integer
    Public DeliveryChargePayType As Integer
    Public TaskId As Integer = 0

    Public Sub New()
    End Sub



    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    ''' <summary>
    ''' Stores the settings and logs the start once the debug level is set. By default it then adds
    ''' the task through WriteToDatabase and keeps the id in TaskId.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal logPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean, ByVal description As String, ByVal dataDirectory As String, ByVal runAsync As Boolean, ByVal autoStart As Boolean, ByVal logLevel As Integer, ByVal fileMask As String, ByVal archiveDaysBeforeObsolete As Integer, ByVal errorDaysBeforeObsolete As Integer, ByVal numberOfFilesPerProcess As Integer, ByVal fileProcessDelay As Integer, ByVal transactionProcessDelay As Integer, ByVal compressArchiveTLD As Boolean, ByVal giftCardSalePayType As Integer, ByVal deliveryChargePayType As Integer, Optional ByVal messageQueueNumber As Integer = 1, Optional ByVal logEnabled As Boolean = True, Optional ByVal addToDatabase As Boolean = True)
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
        Me.CompressArchiveTLD = compressArchiveTLD
        Me.GiftCardSalePayType = giftCardSalePayType
        Me.DeliveryChargePayType = deliveryChargePayType
        Me.RunAsync = runAsync
        Me.AutoMode = autoStart
        Me.LogDebugLevel = logLevel
        Me.LogEnabled = logEnabled
        'THIS WILL LOG THE DEBUG LEVELS
        Me.LogStart() 'needs debug level
        If addToDatabase Then
            Me.TaskId = Me.WriteToDatabase()
        End If
    End Sub
    'Task Base Functions
    Public Overrides Sub ProcessTask()
        ' The Finally also runs on the early Exit Sub. An exception escaping Process is logged
        ' here and ends the loop. The Finally then marks the task completed unless the status is
        ' Err.
        Try
            'If this task is already running then exit
            If Me.SetTaskRunning() = False Then Exit Sub

            While Me.Cancelled = False
                'Process Data
                Process()
                'Give the machine a break 
                System.Threading.Thread.Sleep(1000)
            End While
        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred ProcessTranExportXmlFiles. Exception: {0}", ex.ToString)
        Finally
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Cleanup only follows a pass that returned True. A pass stopped by cancellation or by the
    ''' file limit leaves old files in place until a later full pass.
    ''' </summary>
    Private Sub Process()
        Try
            If Me.ProcessTranExportXmlFiles = True Then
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
    ''' Returns True when no files match or when all of them fit within NumberOfFilesPerProcess. For
    ''' example, with 12 files and a limit of 5, five are handled and False is returned.
    ''' </summary>
    Private Function ProcessTranExportXmlFiles() As Boolean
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
                ' Declared As Object, so ProcessExport is bound late. Any exception from
                ' construction or from ProcessExport marks the file as failed.
                Dim xmlDataProcessor As Object = New POSixmlPolling(myFiles(iFile).FullName, MessageQueueNumber, GiftCardSalePayType, DeliveryChargePayType)
                'Validates the file, updates the database table, sends a POS update message to the Polling object.
                xmlDataProcessor.ProcessExport()
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.RENVATECTasks, "Exception occurred processing xml data. File: {0}, Exception: {1}", myFiles(iFile).Name, ex.ToString)
                success = False
            Finally
                'Move File to archive 
                If success Then
                    ' A successful file goes to Archive with the compression flag; a failed file
                    ' goes to Error without it.
                    FileUtility.ArchiveFile(myFiles(iFile), Path.Combine(DataDirectory, "Archive"), CompressArchiveTLD)
                Else
                    FileUtility.ArchiveFile(myFiles(iFile), Path.Combine(DataDirectory, "Error"))
                End If
            End Try

            ' Checked after each file, so a cancel takes effect within one file. Returning False
            ' also makes Process skip cleanup.
            If Cancelled Then
                SetStatusMsg("Canceled")
                Return False
            End If
            System.Threading.Thread.Sleep(FileProcessDelay)

        Next

        Me.SetStatusMsg("Completed")

        Return completed
    End Function

#Region "Database"
    ''' <summary>
    ''' Adds the settings via TaskService, passing the flags as 1 or 0, and stores the returned id
    ''' in NameId. A value of 0 or less is logged and still returned.
    ''' </summary>
    Public Function WriteToDatabase() As Integer
        Me.NameId = TaskService.AddPOSixml(Me.Name, Me.Description, Me.DataDirectory, Me.FileMask, Me.MessageQueueNumber, Me.LogDebugLevel, IIf(Me.LogEnabled, 1, 0), IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), ArchiveDaysBeforeObsolete, ErrorDaysBeforeObsolete, NumberOfFilesPerProcess, FileProcessDelay, TransactionProcessDelay, CompressArchiveTLD, GiftCardSalePayType, DeliveryChargePayType)
        If Me.NameId <= 0 Then
            Me.Log(0, "Error: Failed to add POSixml task to the database")
        End If
        Return Me.NameId
    End Function

    ''' <summary>
    ''' Uses the NameId set earlier. A service result of 0 or less gives False and a log entry.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        Dim retVal As Boolean = True
        If TaskService.UpdatePOSixml(Me.NameId, Me.Name, Me.Description, Me.DataDirectory, Me.FileMask, Me.MessageQueueNumber, Me.LogDebugLevel, IIf(Me.LogEnabled, 1, 0), IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), ArchiveDaysBeforeObsolete, ErrorDaysBeforeObsolete, NumberOfFilesPerProcess, FileProcessDelay, TransactionProcessDelay, CompressArchiveTLD, GiftCardSalePayType, DeliveryChargePayType) <= 0 Then
            retVal = False
            Me.Log(0, "Error: Failed to update POSixml task in the database")
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Deletes by NameId and Name, with the same rule: 0 or less means failure.
    ''' </summary>
    Public Function DeleteFromDatabase() As Boolean
        Dim retVal As Boolean = True
        If TaskService.DeletePOSixml(Me.NameId, Me.Name) <= 0 Then
            retVal = False
            Me.Log(0, "Error: Failed to delete POSixml task in the database")
        End If
        Return retVal
    End Function
#End Region
End Class
