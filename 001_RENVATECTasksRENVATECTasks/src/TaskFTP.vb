' Runs one configured FTP or SFTP transfer as a scheduled task and keeps its settings in the task
' database. The full constructor copies the connection and transfer settings into public fields
' and, by default, stores them through TaskService.AddFTP. The id that call returns is kept in
' NameId for later updates and deletion. ProcessTask hands the settings and three callbacks to
' Brinofen.Common.FTP, waits for the transfer to end, and marks the task completed; CallBack is
' what ends that wait. ReadyToProcess clears a run that has stayed Running longer than MaxRunTime
' minutes, so a later check can start it again.
Imports System
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.MMSFTP
Imports RENVATEC.Utilities.RENVATECTask

Public Class TaskFTP
    Inherits Task
    Public UserName As String
    Public Password As String
    Public Address As String
    Public Port As Short
    Public LocalPath As String
    Public RemotePath As String
    Public DeleteFiles As Boolean
    Public OverrideExistingFiles As Boolean
    Public ArchiveFiles As Boolean
    Public SafeSend As Boolean
    Public RecreateFolderStructure As Boolean
    Public TransferType As ftpTransferType
    Public DataTransferMethod As ftpDataTransferMethod
    ''' <summary>
    ''' Measured in minutes; it bounds both the wait for the transfer in ProcessTask and the
    ''' stuck-run reset in ReadyToProcess.
    ''' </summary>
    Public MaxRunTime As Integer = 15
    Private _useSFTP As Boolean
    Private _sftpCertificatePath As String
    ''' <summary>
    ''' Created anew on each run in ProcessTask and Nothing before the first run, which is why
    ''' CallBack reaches it through ?.
    ''' </summary>
    Private _transferEnded As System.Threading.ManualResetEvent

    Public Property UseSFTP() As Boolean
        Get
            Return _useSFTP
        End Get
        Set(ByVal value As Boolean)
            _useSFTP = value
        End Set
    End Property

    Public Property SftpCertificatePath() As String
        Get
            Return _sftpCertificatePath
        End Get
        Set(ByVal value As String)
            _sftpCertificatePath = value
        End Set
    End Property

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.new(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    ''' <summary>
    ''' The arguments come in a different order from the fields, with ArchiveFiles before
    ''' OverrideFiles. LocalPath and RemotePath must not be Nothing, because they are trimmed.
    ''' </summary>
    Public Sub New(ByVal Name As String, _
                   ByVal LogPath As String, _
                   ByVal LockPath As String, _
                   ByVal LockTask As Boolean, _
                   ByVal Description As String, _
                   ByVal UserName As String, _
                   ByVal Password As String, _
                   ByVal Address As String, _
                   ByVal Port As Short, _
                   ByVal LocalPath As String, _
                   ByVal RemotePath As String, _
                   ByVal DeleteFiles As Boolean, _
                   ByVal ArchiveFiles As Boolean, _
                   ByVal OverrideFiles As Boolean, _
                   ByVal RecreateFolderStructure As Boolean, _
                   ByVal SafeSend As Boolean, _
                   ByVal RunAsync As Boolean, _
                   ByVal AutoStart As Boolean, _
                   ByVal TransferType As ftpTransferType, _
                   ByVal DataTransferMethod As ftpDataTransferMethod, _
                   ByVal LogLevel As Integer, _
                   ByVal useSFTP As Boolean, _
                   ByVal sftpCertificatePath As String, _
                   Optional ByVal AddToDatabase As Boolean = True)

        MyBase.New(Name, LogPath, LockPath, LockTask)
        ' Logging is enabled and started before any field is set, so the database call below can
        ' already write to the log.
        Me.LogEnabled = True
        Me.LogStart()

        Me.Description = Description
        Me.UserName = UserName
        Me.Password = Password
        Me.Address = Address
        Me.Port = Port
        Me.LocalPath = LocalPath.Trim
        Me.RemotePath = RemotePath.Trim
        Me.DeleteFiles = DeleteFiles
        Me.OverrideExistingFiles = OverrideFiles
        Me.ArchiveFiles = ArchiveFiles
        Me.SafeSend = SafeSend
        Me.RunAsync = RunAsync
        Me.AutoMode = AutoStart
        Me.TransferType = TransferType
        Me.RecreateFolderStructure = RecreateFolderStructure
        Me.DataTransferMethod = DataTransferMethod
        Me.LogDebugLevel = LogLevel
        Me.UseSFTP = useSFTP
        Me.SftpCertificatePath = sftpCertificatePath
        ' If the insert fails, the object is still built, with NameId at zero or below and an
        ' error logged.
        If AddToDatabase Then
            Me.WriteToDatabase()
        End If
    End Sub

    ''' <summary>
    ''' Returns True whenever the base does. Otherwise, a run still Running after MaxRunTime minutes
    ''' gets a warning and is completed, yet this call still returns False, so the task becomes
    ''' eligible only on a later check. For example, with MaxRunTime 15, a run started 20 minutes
    ''' ago is reset here.
    ''' </summary>
    Public Overrides Function ReadyToProcess() As Boolean

        If MyBase.ReadyToProcess = True Then
            ReadyToProcess = True
        Else
            ' Lets check for a timeout
            If Me.Status = TaskStatus.Running Then
                If DateDiff(DateInterval.Minute, Me.StartTime, Now) >= Me.MaxRunTime Then
                    Me.Log(TaskLoggingLevel.None, "Warning: Maximum run time of " & Me.MaxRunTime & " has been reached. Process is being reset")
                    Me.SetTaskCompleted()
                End If
            End If

            ReadyToProcess = False
        End If
    End Function

    Public Overrides Sub ProcessTask()
        Dim FTPObj As Brinofen.Common.FTP


        Try
            Me.Log(TaskLoggingLevel.Information, "Info: Task processing")

            ' only run if we can change from ready -> running
            If Not Me.SetTaskRunning Then
                Exit Sub
            End If

            'Sets up the FTP object with specific FTP informations 
            FTPObj = New Brinofen.Common.FTP(Me.Name, Me.UserName, Me.Password, Me.Address, Me.Port, Me.LocalPath, Me.RemotePath, Me.DeleteFiles, Me.ArchiveFiles, Me.RecreateFolderStructure, Me.SafeSend, Me.TransferType, Me.DataTransferMethod, UseSFTP, SftpCertificatePath, AddressOf Me.CallBack, AddressOf Me.LogCallBack, AddressOf Me.SetStatusMsg)

            ' SFTP transfers in line; plain FTP returns at once and ends through CallBack, which
            ' is awaited here (at most MaxRunTime), so the task completes once, on its own thread.
            _transferEnded = New System.Threading.ManualResetEvent(UseSFTP)
            FTPObj.Transfer()
            _transferEnded.WaitOne(TimeSpan.FromMinutes(Me.MaxRunTime))
            ' The task completes whether the event was set or the wait timed out; WaitOne's result
            ' is not consulted.
            Me.SetTaskCompleted()

        Catch ex As Exception
            Me.Log("Exception: [ProcessTask] - " & ex.Message)
            Me.SetStatusMsg(ex.Message)
            Me.SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Maps the transfer's final status to text for the log and ends the wait in ProcessTask.
    ''' </summary>
    Public Function CallBack(ByVal TransferStatus As ftpTransferStatus) As Boolean
        Dim sTransferStatusMsg As String = String.Empty
        Select Case TransferStatus
            Case ftpTransferStatus.ErrorConnecting : sTransferStatusMsg = "Error Connecting"
            Case ftpTransferStatus.ErrorDeleting : sTransferStatusMsg = "Error Deleting"
            Case ftpTransferStatus.ErrorLoggingOn : sTransferStatusMsg = "Error Logging On"
            Case ftpTransferStatus.ErrorChangingFolder : sTransferStatusMsg = "Error Changing Folder"
            Case ftpTransferStatus.ErrorReceiving : sTransferStatusMsg = "Error Receiving"
            Case ftpTransferStatus.ErrorRenaming : sTransferStatusMsg = "Error Renaming"
            Case ftpTransferStatus.ErrorSending : sTransferStatusMsg = "Error Sending"
            Case ftpTransferStatus.ErrorListing : sTransferStatusMsg = "Error Listing"
            Case ftpTransferStatus.SuccessConnecting : sTransferStatusMsg = "Success Connecting"
            Case ftpTransferStatus.SuccessLoggingOn : sTransferStatusMsg = "Success Logging On"
            Case ftpTransferStatus.SuccessChangingFolder : sTransferStatusMsg = "Success Changing Folder"
            Case ftpTransferStatus.SuccessReceiving : sTransferStatusMsg = "Success Receiving"
            Case ftpTransferStatus.SuccessSending : sTransferStatusMsg = "Success Sending"
            Case ftpTransferStatus.Complete : sTransferStatusMsg = "Complete"
            Case ftpTransferStatus.None : sTransferStatusMsg = "None"
            ' Any status not listed above is logged as Unknown.
            Case Else
                sTransferStatusMsg = "Unknown"
        End Select
        Me.Log(TaskLoggingLevel.Information, "Info: FTP callback function. FTP Status=[" & sTransferStatusMsg & "]")
        ' The event is set on every call, whatever the status, so the first callback ends the wait
        ' in ProcessTask.
        _transferEnded?.Set()
    End Function

    ''' <summary>
    ''' Forwards the transfer's log lines at the level the transfer chooses.
    ''' </summary>
    Public Function LogCallBack(ByVal LogLevel As Integer, ByVal LogMsg As String) As Boolean
        Me.Log(LogLevel, LogMsg)
    End Function
    Public Function WriteToDatabase() As Boolean
        ' Returns True on success
        WriteToDatabase = True
        ' Booleans go to the service as 1 or 0, except OverrideExistingFiles and UseSFTP, which
        ' are passed as Boolean; the returned id becomes NameId, and a value of zero or below
        ' counts as failure.
        Me.NameId = Brinofen.Services.TaskService.AddFTP(Me.Name, Me.Description, Me.UserName, Me.Password, Me.Address, Me.Port, Me.LocalPath, Me.RemotePath, IIf(Me.DeleteFiles, 1, 0), IIf(Me.ArchiveFiles, 1, 0), Me.OverrideExistingFiles, IIf(Me.RecreateFolderStructure, 1, 0), IIf(Me.SafeSend, 1, 0), IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), Me.TransferType, Me.DataTransferMethod, Me.LogDebugLevel, Me.UseSFTP, Me.SftpCertificatePath)
        If Me.NameId <= 0 Then
            WriteToDatabase = False
            Me.Log(String.Format("Error: Failed to add FTP task [{0}]", Me.Name))
        End If
    End Function

    Public Function UpdateDatabase() As Boolean
        ' Returns True on success
        UpdateDatabase = True
        ' Finds the stored task by NameId, so it needs the id set by WriteToDatabase; a result of
        ' zero or below is logged as a failure.
        If Brinofen.Services.TaskService.UpdateFTP(Me.NameId, Me.Name, Me.Description, Me.UserName, Me.Password, Me.Address, Me.Port, Me.LocalPath, Me.RemotePath, IIf(Me.DeleteFiles, 1, 0), IIf(Me.ArchiveFiles, 1, 0), Me.OverrideExistingFiles, IIf(Me.RecreateFolderStructure, 1, 0), IIf(Me.SafeSend, 1, 0), IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), Me.TransferType, Me.DataTransferMethod, Me.LogDebugLevel, Me.UseSFTP, Me.SftpCertificatePath) <= 0 Then
            UpdateDatabase = False
            Me.Log(String.Format("Error: Failed to update FTP task [{0}]", Me.Name))
        Else
            Me.Log(String.Format("Info: Updated FTP task [{0}]", Me.Name))
        End If
    End Function

    Public Function DeleteFromDatabase() As Boolean
        ' Returns True on success
        DeleteFromDatabase = True
        ' LogEnd, the counterpart of LogStart in the full constructor, runs only when the delete
        ' succeeds.
        If Brinofen.Services.TaskService.DeleteFTP(Me.NameId, Me.Name) <= 0 Then
            DeleteFromDatabase = False
            Me.Log(TaskLoggingLevel.None, "Error: Failed to delete FTP task in the database")
        Else
            Me.Log(String.Format("Info: Deleted FTP task [{0}]", Me.Name))
            Me.LogEnd()
        End If
    End Function

End Class
