' Polls a configured directory whose subdirectories are named by POS store code. It hands each
' store's *.txt TLog files to TlogData, then moves every file into an "Archive" or "Errors"
' folder. CreateTasks builds one task per ComprisTLogTask record. ProcessTask walks the
' directories and ProcessEntity walks the files, but only after CheckStoreSetup has resolved and
' validated the store's poll configuration and POS setup. _fileCounter is shared across all
' directories in one run to cap the files handled at MaxFiles. A failure in one directory or file
' is logged and does not stop the others.
Imports RENVATEC.POS.ComprisTLog
Imports RENVATEC.Utilities

''' <summary>
''' Each instance is bound to one ComprisTLogTask record, which supplies the polling directory, file
''' cap and message queue number.
''' </summary>
Public Class TaskComprisTLog
    Inherits Task

    ''' <summary>
    ''' Path.GetFileName leaves this mask unchanged, so only .txt files are picked up.
    ''' </summary>
    Private Const _fileMask As String = "*.txt"
    Private _tlogTask As Mx.BusinessObjects.ComprisTLogTask
    Private _fileCounter As Integer 'Global file counter across all entity directories

    ''' <summary>
    ''' Name, RunAsync and AutoMode all come from the record, not from the server configuration.
    ''' </summary>
    Public Sub New(ByVal tlogTask As Mx.BusinessObjects.ComprisTLogTask)
        MyBase.New(tlogTask.TaskName)
        _tlogTask = tlogTask
        Me.RunAsync = tlogTask.RunAsync
        Me.AutoMode = tlogTask.AutoStart
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Exit Sub

            ' These early exits still pass through Finally, so the run is recorded as completed
            ' with only a warning logged.
            If String.IsNullOrEmpty(_tlogTask.PollingDirectory) Then
                MxLogger.LogWarning(MxLogger.LogCategory.DeviceAdapter, MxLogger.EventId.Log_Interface, 0, "Compris TLog Task", Nothing, "Polling directory is not set.")
                Exit Sub
            End If

            If Not System.IO.Directory.Exists(_tlogTask.PollingDirectory) Then
                MxLogger.LogWarning(MxLogger.LogCategory.DeviceAdapter, MxLogger.EventId.Log_Interface, 0, "Compris TLog Task", Nothing, "Polling directory does not exist: {0}", _tlogTask.PollingDirectory)
                Exit Sub
            End If

            Dim directories() As IO.DirectoryInfo = (New IO.DirectoryInfo(_tlogTask.PollingDirectory)).GetDirectories()
            ' A polling directory with no subdirectories ends the run as completed with no status
            ' message.
            If directories Is Nothing OrElse directories.Length <= 0 Then Exit Sub
            SetStatusMsg(String.Format("{0} directories to process (TLog Data).", directories.Length))

            Dim dirIndex As Integer = 1 'Current directory count
            ' Resetting here makes MaxFiles a per-run limit, not a lifetime one.
            _fileCounter = 0 'reset number of files processed
            For Each directoryInfo As IO.DirectoryInfo In directories
                Try
                    ' Once the cap is reached, the remaining directories wait for the next run,
                    ' and Finally still marks the task completed.
                    If _fileCounter >= _tlogTask.MaxFiles Then
                        SetStatusMsg(String.Format("Maximum processed files per iteration reached ({0})", _fileCounter))
                        Exit Sub
                    End If
                    ProcessEntity(directoryInfo, dirIndex, directories.Length)
                Catch ex As Exception
                    MxLogger.LogError(MxLogger.LogCategory.DeviceAdapter, MxLogger.EventId.Log_Interface, 0, "Compris TLog Task", Nothing, "Error processing entity directory:{0}{1}Exception:{2}", directoryInfo, vbCrLf, ex)
                End Try
                dirIndex += 1
                If Me.Cancelled Then Exit For
            Next
        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.DeviceAdapter, MxLogger.EventId.Log_Interface, 0, "Compris TLog Task", Nothing, "Processing Exception:{0}", ex.ToString)
            Log(0, String.Format("Exception: [ProcessTask] {0}", ex.ToString))
        Finally
            ' A run that could not take its lock is left in Err, not recorded as completed.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub ProcessEntity(ByVal entityDirectory As IO.DirectoryInfo, ByVal dirIndex As Integer, ByVal dirCount As Integer)
        Dim storeCode As String = entityDirectory.Name
        Dim pollConfig As Mx.BusinessObjects.PollConfiguration = Nothing
        Dim posSetup As Mx.BusinessObjects.PollPos = Nothing
        CheckStoreSetup(storeCode, pollConfig, posSetup)
        ' One processor is created per store directory and reused for every file in it.
        Dim tlogProcessor = New TlogData(pollConfig, posSetup, _tlogTask.MessageQueueNumber)


        Dim files() As IO.FileInfo = entityDirectory.GetFiles(IO.Path.GetFileName(_fileMask))
        If files IsNot Nothing Then
            ' GetFiles returns an empty array rather than Nothing, so an empty directory just
            ' reports 0 files.
            SetStatusMsg(String.Format("{0} files for EntityID: {1}", files.Length, pollConfig.EntityID))

            Dim fileIndex As Integer = 1 'Current file index
            Dim numberOfFailedFiles As Integer = 0
            For Each filename As IO.FileInfo In files
                Dim archive As Boolean = True  'Tracks the archive directory

                ' The cap is checked before every file. With MaxFiles = 100 and a first directory
                ' of 60 files, the second directory stops after its 40th file.
                If _fileCounter >= _tlogTask.MaxFiles Then
                    SetStatusMsg(String.Format("Maximum processed files per iteration reached ({0})", _fileCounter))
                    Exit Sub
                End If
                ' The error segment appears only after a failure. With two failed files this reads
                ' "File 3 of 10 -2 errors - For EntityID: 5 - (Directory 1 of 4)", and with none
                ' it reads "File 3 of 10 - For EntityID: 5 - …".
                SetStatusMsg(String.Format("File {0} of {1} -{3} For EntityID: {2} - (Directory {4} of {5})", fileIndex, files.Length, pollConfig.EntityID, If(numberOfFailedFiles > 0, String.Format("{0} errors -", numberOfFailedFiles), ""), dirIndex, dirCount))
                Try
                    tlogProcessor.ProcessEntityFile(filename.FullName)
                Catch ex As Exception
                    MxLogger.LogError(MxLogger.LogCategory.DeviceAdapter, MxLogger.EventId.Log_Interface, 0, "Compris TLog Task", Nothing, "Error processing entity Filename:{0}{1}Exception:{2}", filename, vbCrLf, ex)
                    archive = False
                Finally
                    ' Archiving happens in Finally, so each file is moved out of the polling
                    ' folder whether it succeeded or failed. This keeps a failed file from being
                    ' retried on the next run.
                    If archive Then
                        RENVATECUtils.ManageFiles.ArchiveFile(filename.FullName, RENVATECUtils.ManageFiles.ArchiveFolderStyle.ArchiveLocated, RENVATECUtils.ManageFiles.ArchiveFileNameStyle.AppendDateTime, "Archive")
                    Else
                        RENVATECUtils.ManageFiles.ArchiveFile(filename.FullName, RENVATECUtils.ManageFiles.ArchiveFolderStyle.ArchiveLocated, RENVATECUtils.ManageFiles.ArchiveFileNameStyle.AppendDateTime, "Errors")
                        numberOfFailedFiles += 1
                    End If
                End Try

                fileIndex += 1
                ' Failed files count toward MaxFiles as well.
                _fileCounter += 1
                If Me.Cancelled Then Exit For
            Next

        End If
    End Sub

    ''' <summary>
    ''' Results are returned through the ByRef arguments. Any failed check throws, which makes the
    ''' caller skip the whole directory.
    ''' </summary>
    Private Sub CheckStoreSetup(ByVal storeCode As String, ByRef pollConfig As Mx.BusinessObjects.PollConfiguration, ByRef posSetup As Mx.BusinessObjects.PollPos)

        pollConfig = Mx.Services.PollConfigurationService.GetPollConfiguration_ByPOSStoreCode(storeCode)
        If pollConfig Is Nothing Then
            Throw New Exception(String.Format("No poll configuration for StoreCode: {0}", storeCode))
        End If

        ' An EntityID of zero or less is treated as not set up.
        If pollConfig.EntityID <= 0 Then
            Throw New Exception(String.Format("Invalid EntityID for StoreCode: {0}", storeCode))
        End If

        ' The store's PollPOS id.
        posSetup = Mx.Services.PollPOSService.GetEntityByPollPosId(CLng(pollConfig.PollPOSID), pollConfig.EntityID)
        If posSetup Is Nothing Then
            Throw New Exception(String.Format("No matching Poll POS setup for EntityID:{0} PollPOSID:{1}", pollConfig.EntityID, pollConfig.PollPOSID))
        End If
        ' The POS must be registered with the Compris TLog register type, or its files are not
        ' parsed.
        If posSetup.RegisterType <> TlogData.ComprisTlogPOSType Then
            Throw New Exception(String.Format("Invalid POS setup for EntityID:{0}. Expected:{1} Actual:{2}", pollConfig.EntityID, TlogData.ComprisTlogPOSType, posSetup.RegisterType))
        End If

    End Sub

    Public Shared Function CreateTasks() As List(Of TaskComprisTLog)

        Dim tlogList As Mx.BusinessObjects.ComprisTLogTaskList = Mx.Services.TaskService.GetComprisTLog
        ' No records gives Nothing, but records whose constructors all fail give an empty list, so
        ' callers must handle both.
        If tlogList Is Nothing OrElse tlogList.Count <= 0 Then Return Nothing

        Dim returnList As New List(Of TaskComprisTLog)
        For Each tlog As Mx.BusinessObjects.ComprisTLogTask In tlogList
            Try
                ' A failure building one task is logged and does not stop the others from being
                ' created.
                returnList.Add(New TaskComprisTLog(tlog))
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.DeviceAdapter, MxLogger.EventId.Log_Interface, 0, "Compris TLog Task", Nothing, "Exception occurred instantiating task:{0}", ex.ToString)
            End Try
        Next

        Return returnList
    End Function

End Class
