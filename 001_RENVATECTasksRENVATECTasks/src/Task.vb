Imports System.Threading
Imports System.IO
Imports System.Xml
Imports RENVATEC.Utilities
Imports RENVATEC.Generic

Public MustInherit Class Task
    Implements ITaskController
#Region " Member variables "
    ' Info attributes
    Public Name As String
    Public NameId As Integer
    Public Description As String
    Public Group As String

    ' Scheduling attributes
    Public NextRunTime As Date
    Public LastRunTime As Date
    Public LastDuration As Long
    ' Status attributes
    Public Status As TaskStatus
    Public StatusMsg As String
    Public LastMessage As String        ' So that the status message can still be retrieved after the task has completed
    Public Priority As TaskPriority
    Public StartTime As Date ' Used to work out the duration
    Public RunCount As Integer = 0 ' Number of times the task has been run. Rudimentary way of working out number of expired images, etc.

    ' Behaviour attributes
    Public AutoMode As Boolean = False      ' Is this task available to be run automatically?
    Public RunAsync As Boolean = False      ' Should this task process be run asychronously (Long-term option won't be used from DCS (hopefully))
    Public LockFilePath As String       ' Path where locking file will be stored
    Public LockName As String           ' Name of the lock file
    Public LockTask As Boolean = False      ' Should the task be locked
    Public ForcedProcess As Boolean = False     ' Set to true by SetTaskRunning if the task is running via the 'Immediate' status
    Public LockStatus As TaskLockStatus = TaskLockStatus.NoLock
    Public Suspend As Boolean = False           ' Should this task be suspended
    Public SuspendStart As String           ' Time when the task should be suspended
    Public SuspendEnd As String             ' Time when the task should work again

    ' Log attributes
    Private LogLock As New ReaderWriterLock
    Public LogEnabled As Boolean
    Public ForecastingNumOfDays As Integer
    Public ForecastingOffsetDays As Integer
    Public LogDebugLevel As Integer = 2
    Private _rootLogPath As String
    Protected LogFileName As String
    Protected LogStream As FileStream
    Protected LogFile As StreamWriter
    Protected LogDay As Integer
    Private Const LogLockTimeout As Long = 10000
    Private Const LogDateFormat As String = "yyyy/MM/dd HH:mm:ss"

    ' Monitoring attributes
    Protected MonitorName As String

    ' Threading attributes
    Protected ProcessThread As System.Threading.Thread     ' The processing thread for the task
    Protected ProcessThreadNumber As Integer = 0
    Protected TaskMutex As Mutex               ' Mutex for managing the task lock status
    Protected Cancelled As Boolean = False     ' Has the task been cancelled
    Protected MutexOwnership As Boolean

#End Region

#Region "Constructors"
    Public Sub New()
        ' Set backup values here for those that aren't set in the constructors of subclasses

        ' For legacy not everything will use this, so error checking needs to be done
        Status = TaskStatus.Offline
        Priority = TaskPriority.None
        ' This is an overridable call from the base constructor. Overrides run before the derived
        ' constructor body and must not depend on it.
        GetSettings()
    End Sub
    Public Sub New(ByVal Name As String)
        MyClass.New()
        ' Set standard values based on passed values
        Me.Name = Name
        CreateMonitorName()
        Priority = TaskPriority.None

        ' Get info from the database
        Call GetTaskNameId()
        ' GetLastRunTime queries by NameId, so it must follow GetTaskNameId.
        Call GetLastRunTime()   'Updated to get next run time at the same time - NextRunTime will be set
        ReadyToProcess()        'Updates status to 'Ready' if necessary
    End Sub
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        ' Set attributes obtained from the Core.xml file
        MyClass.New(Name)
        ' Assigned only after the base constructors have run. A log opened during them uses .\log
        ' until the file is reopened on a new day.
        _rootLogPath = LogPath
        Me.LockFilePath = LockFilePath
        Me.LockTask = LockTask
        LockStatus = TaskLockStatus.NoLock
    End Sub
#End Region

#Region "Public settings functions"
    Protected Overridable Sub GetSettings()
        ' This is just here for legacy inheritance - inherited classes will contain their own 'GetSettings' sub
    End Sub
#End Region

#Region " Public processing functions "
    Public Overridable Sub Close()
        ' To be defined by inheriting classes
    End Sub

    ''' <summary>
    ''' Immediate is tested before the suspend window, so it overrides it. Running and Cancelling
    ''' are tested before AutoMode, so a task that is running is not set to Offline.
    ''' </summary>
    Public Overridable Function ReadyToProcess() As Boolean
        ' 1. Has the task been set to immediate
        ' 2. Is the task being suspended
        ' 3. Is the task ready to process
        If Status = TaskStatus.Immediate Then
            Log(5, "Info: Task set to run immediately")
            Return True
        ElseIf Suspended() Then
            Log(10, "Info: Task is currently suspended")
            Return False
        End If

        Call GetCurrentStatus()
        If Status = TaskStatus.Running Or Status = TaskStatus.Cancelling Then
            Log(10, "Info: Task is already running")
            ReadyToProcess = False
        ElseIf Not AutoMode Then
            Log(10, "Info: Task is not running in auto-mode")
            Status = TaskStatus.Offline
            ReadyToProcess = False
        ElseIf NextRunTime = #12:00:00 AM# Then
            Log(10, "Info: No next run time set for task")
            Status = TaskStatus.NonePending
            ReadyToProcess = False
        ElseIf DateDiff(DateInterval.Second, Date.Now, NextRunTime) > 0 Then
            Log(10, "Info: Task is pending")
            Status = TaskStatus.Pending
            ReadyToProcess = False
        Else
            Log(10, "Info: Task is ready to run")
            Status = TaskStatus.Ready
            ReadyToProcess = True
        End If
    End Function
    Public Overridable Sub ProcessTaskThread()
        Log(3, "Info: Spawning process thread")
        ProcessThread = New System.Threading.Thread(AddressOf SafeProcessTask)
        ProcessThread.Name = Name
        ' The hash identifies this thread in LogPrefix. It stays 0 until a thread has been
        ' spawned.
        ProcessThreadNumber = ProcessThread.GetHashCode()
        ProcessThread.Start()
    End Sub

    Public Overridable Function GetQueueName() As String
        ' The default is to have no QUeue
        Return String.Empty
    End Function

    ' We're going to wrap the thread so that we can easily intercept exceptions and log them so tasks don't run off into
    ' some funny state.
    Private Sub SafeProcessTask()
        Try
            If TypeOf Me Is IAsyncTask Then
                ProcessTaskAsync()
            Else
                ProcessTask()
            End If
        Catch ex As ThreadAbortException
            ' CheckForCancel aborts the thread of a cancelled run, which keeps its Cancelled status.
        Catch ex As Exception
            Log($"Task threw exception {ex}")
            Status = TaskStatus.Err
        End Try
    End Sub

    Private Sub ProcessTaskAsync()
        Try
            If Not SetTaskRunning() Then
                Return
            End If

            Dim runner As New AsyncTaskRunner(CType(Me, IAsyncTask))
            runner.Run()
        Finally
            ' An exception from Run passes through here before SafeProcessTask sets Err, so
            ' completion is still recorded and the lock released. A failed SetTaskRunning has
            ' already set Err, so completion is skipped.
            If Status <> TaskStatus.Err Then
                SetTaskCompleted()
            End If
        End Try
    End Sub

    ' ProcessTask - must be defined by inheriting classes
    Public MustOverride Sub ProcessTask()

    Public Overridable Function Cancel()
        ' This function can be called asynchronously - needs to take state into account
        If Status = TaskStatus.Running Then
            Log(3, "Info: Cancelling current task")
            Cancelled = True
            Status = TaskStatus.Cancelling
        End If
    End Function

    Public Overridable Function CheckForCancel() As Boolean
        ' Must be called in ProcessTask at regular intervals - specific intervals will be set in inherited classes
        ' ProcessTask should EXIT IMMEDIATELY if this function returns TRUE

        If Cancelled Then
            ' A cancelled run still records a last run time, so the schedule moves on to the next
            ' start.
            Status = TaskStatus.Cancelled
            SetStatusMsg("")
            Call UpdateLastRunTime()
            Call GetLastRunTime()   'Updated to get next run time as well - NextRunTime will be set

            Log("Info: Task is set to cancelled, aborting processing thread")
            ProcessThread.Abort()
            Log(3, "Info: Process thread aborted")

            Return True
        Else
            Return False
        End If
    End Function

    Public Overridable Function GetStatusMsg() As String
        Return StatusMsg
    End Function

    Public Overridable Function GetCurrentStatus() As TaskStatus
        Return Status
    End Function


    Public Overridable Function GetDuration() As Integer
        ' Initialise the duration
        GetDuration = 0

        If Status = TaskStatus.Running Or Status = TaskStatus.Cancelling Then
            GetDuration = DateDiff(DateInterval.Second, StartTime, Date.Now)
            ' A running task never reports 0, so 0 always means not running.
            If GetDuration = 0 Then GetDuration = 1
        End If
    End Function
    Private Function IsCancelled() As Boolean Implements ITaskController.IsCancelled
        Return Cancelled
    End Function
    Private Function Suspended() As Boolean
        'Need to calculate if the current time is bewteen the suspend start and end times
        'If so, the status will be suspended, and therefor not pending.  If it isn't,
        'and it is suspended (ie. in a block of non-suspended time, everything will proceed
        'as normal
        If Not Suspend Then Return False
        Dim TimeNow As String = Format(Now, "HH:mm")
        Try
            ' Times are compared as strings. SuspendStart and SuspendEnd must be zero-padded
            ' 24-hour "HH:mm" for string order to match time order. With "22:00" to "06:00" the
            ' window wraps midnight, and "23:15" or "05:59" are suspended. Both ends are
            ' inclusive.
            If SuspendEnd < SuspendStart Then
                'suspends for the start of one day, and the end of the other
                If TimeNow >= SuspendStart Or TimeNow <= SuspendEnd Then Return True
            Else
                'suspends for between start and end on one day
                If TimeNow >= SuspendStart And TimeNow <= SuspendEnd Then Return True
            End If
            ' An exception while comparing counts as not suspended.
            Return False
        Catch err As Exception
            Return False
        End Try
    End Function
#End Region

#Region " Task Control functions "
    Public Sub SetStatusMsg(ByVal StatusMsg As String) Implements ITaskController.SetStatusMsg
        ' A blank or Nothing message does not overwrite LastMessage, so the last real message
        ' survives a clear.
        If Me.StatusMsg IsNot Nothing Then
            If Not (Me.StatusMsg.Trim() = String.Empty) Then
                LastMessage = Me.StatusMsg
            End If
        End If

        Me.StatusMsg = StatusMsg
    End Sub
    Public Sub SetLastStatusMsg(ByVal StatusMsg As String)
        LastMessage = StatusMsg
    End Sub

    Public Function ReleaseTaskLock() As Boolean
        Try
            If Not TaskMutex Is Nothing Then
                ' Mutex ownership belongs to the thread that acquired it, so this must run on the
                ' thread that called GetTaskLock. Any failure is only logged, and the function
                ' always returns True.
                TaskMutex.ReleaseMutex()
                TaskMutex.Close()
                TaskMutex = Nothing
                LockStatus = TaskLockStatus.Unlocked
                Log(2, "Info: Released mutex lock")
            End If
        Catch ex As Exception
            Log("Exception: [ReleaseTaskLock] " & ex.Message)
        End Try
        Return True
    End Function

    Public Function SetTaskRunning() As Boolean
        If Status = TaskStatus.Immediate Then
            ForcedProcess = True
            Log(2, "Info: Task set to run immediately")
        Else
            ForcedProcess = False
        End If

        ' Status becomes Running before the lock wait. During a long wait the task therefore reads
        ' as already running and can be cancelled.
        Status = TaskStatus.Running
        StartTime = Date.Now

        ' An Immediate run skips the lock entirely, so it can overlap a locked run.
        If Not ForcedProcess Then
            If Not GetTaskLock() Then
                Status = TaskStatus.Err
                LastDuration = DateDiff(DateInterval.Second, StartTime, Date.Now)
                Return False
            End If
        Else
            Log("Info: Process forced to run, so no lock is required")
        End If

        Log(2, "Info: Task running")
        Return True
    End Function
    Public Sub SetTaskCompleted()
        ' Do all the standard stuff that happens when a
        ' a task has completed
        SetStatusMsg("")
        Call UpdateLastRunTime()
        Call GetLastRunTime()  'Updated to get next run time as well - NextRunTime will be set
        ReleaseTaskLock()
        LastDuration = DateDiff(DateInterval.Second, StartTime, Date.Now)
        If LastDuration = 0 Then LastDuration = 1
        If Cancelled Then
            Log(2, "Info: Task successfully cancelled")
            Status = TaskStatus.Cancelled
            Cancelled = False
        Else
            Log(2, "Info: Task completed")
            Status = TaskStatus.Completed

            ' Increment the number of runs
            RunCount += 1
        End If
    End Sub
    Public Function UpdateLastRunTime() As Boolean
        Dim Result As Boolean = True
        Dim ListSQL As String = "EXEC qryRENVATECTask_UpdateLastRunTime " & NameId
        Log(5, "Info: Updating last ran time")
        If Not RENVATECGeneric.RENVATECGeneric_Execute(ListSQL, "TaskSchedule") Then
            Log("Error: Failed to update Last ran time")
            Result = False
        End If
        Return Result
    End Function


    Public Function SetPriority(ByVal Priority As TaskPriority)
        Me.Priority = Priority
    End Function

    Private Sub CreateMonitorName()
        Me.MonitorName = "Task - " & Name
    End Sub

    Public Function CreateMonitorDefaults(Optional ByVal WarningMaxThreshold As Integer = 15, Optional ByVal ErrorMaxThreshold As Integer = 30, Optional ByVal WarningRepeatHours As Integer = 1, Optional ByVal ErrorRepeatHours As Integer = 1) As Boolean
        ' Used to create default monitor records if there not already in existence
        Dim ListSQL As String = String.Empty
        Try
            ' Enclose the name in ''s. I know (in most cases) it doesn't need to be passed in, but I like to :)
            ListSQL = "EXEC qryRENVATECTask_CreateMonitorDefaults " & SQLEncode("ServerManager") & SQLEncode(Me.MonitorName) & SQLEncode(WarningMaxThreshold) & SQLEncode(ErrorMaxThreshold) & SQLEncode(WarningRepeatHours) & SQLEncode(ErrorRepeatHours, False)
            ' With the defaults this runs EXEC qryRENVATECTask_CreateMonitorDefaults
            ' 'ServerManager', 'Task - Purge', 15, 30, 1, 1.
            If Not RENVATECGeneric.RENVATECGeneric_Execute(ListSQL) Then
                Log("Error: Failed to create default monitor records for [" & Name & "] - " & ListSQL)
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region " Task lock functions "
    ''' <summary>
    ''' One lock file entry: Key is the mutex name, Name is the task name and Value is the entry's
    ''' position in the list.
    ''' </summary>
    Private Structure KeyNameValue
        Public Key As String
        Public Name As String
        Public Value As Integer

        Public Overrides Function ToString() As String
            Return Value
        End Function
        Public Sub New(ByVal Key As String, ByVal Name As String, ByVal Value As Integer)
            Me.Key = Key
            Me.Name = Name
            Me.Value = Value
        End Sub
    End Structure

    Public Function GetTaskLock()
        ' Get a Mutex lock. Only one process should be running at a time.
        If LockTask Then
            ' Declared outside the Try so that a failure can close the file and release the mutex held.
            Dim Stream As FileStream
            Dim Mutex() As Mutex
            Dim MutexPointer As Integer = 0
            Dim LockFileOpen As Boolean = True
            Try
                LockStatus = TaskLockStatus.Waiting
                ' Built as LockFilePath\ plus LockName (or Name when LockName is empty) plus
                ' "_Lock.xml". For example, "d:\locks" and Purge give "d:\locks\Purge_Lock.xml".
                ' With an empty LockFilePath the file is relative to the current directory.
                Dim LockFileName As String = IIf(LockFilePath = String.Empty, "", LockFilePath & "\") & IIf(LockName = String.Empty, Name, LockName) & "_Lock.xml"

                Dim Count As Integer = 0
                ' Make sure the Lock file exists
                If File.Exists(LockFileName) Then
                    While Stream Is Nothing
                        Try
                            Log(3, "Info: Lock file [" & LockFileName & "] exists, opening file")
                            Stream = New FileStream(LockFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                        Catch ex As Exception
                            Log("Exception: [GetTaskLock] - " & ex.Message)
                            Count += 1
                            ' The open is retried every 250 ms and gives up after 501 failures,
                            ' about two minutes. Count is shared by the open and create paths.
                            If Count > 500 Then Return False
                            Thread.Sleep(250)
                        End Try
                    End While
                Else
                    While Stream Is Nothing
                        Try
                            Log(3, "Info: Lock file [" & LockFileName & "] does not exist, creating file")
                            Stream = New FileStream(LockFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                        Catch ex As Exception
                            Log("Exception: [GetTaskLock] - " & ex.Message)
                            Count += 1
                            If Count > 500 Then Return False
                            Thread.Sleep(250)
                        End Try
                    End While

                    ' Need to build in an entry in the file so that it can be read
                    Dim MutexDetails As New KeyNameValue( _
                        IIf(LockName = String.Empty, Name, LockName), _
                        Name, _
                        0)
                    WriteMutexXml(Stream, MutexDetails)
                End If

                ' Get the mutexes that it uses
                Dim LockFile As New XmlDocument()
                ' Rewind after any write so the whole document is read from the start.
                Stream.Position = 0
                LockFile.Load(Stream)
                ' The first Mutex child is read, then its siblings. Every sibling must be a Mutex
                ' element carrying Key, Name and Value. Anything else throws, and the lock ends in
                ' TaskLockStatus.Err.
                Dim LockNode As XmlNode = LockFile.DocumentElement("Mutex")
                Dim Mutexes As New ArrayList
                While Not LockNode Is Nothing
                    Mutexes.Add(New KeyNameValue( _
                        LockNode.Attributes("Key").Value, _
                        LockNode.Attributes("Name").Value, _
                        LockNode.Attributes("Value").Value))
                    LockNode = LockNode.NextSibling
                End While

                ' Add in a mutex if necessary
                If Mutexes.Count = 0 Then
                    ' Need to build in an entry in the file so that it can be read
                    Log(3, "Info: No mutexes listed in the lock file. Adding first entry")
                    Dim MutexDetails As New KeyNameValue( _
                        IIf(LockName = String.Empty, Name, LockName), _
                        Name, _
                        0)
                    Mutexes.Add(MutexDetails)
                    WriteMutexXml(Stream, MutexDetails)
                End If

                ' Go through the list of mutexes from the end to make sure that the basic one is requested
                ReDim Mutex(Mutexes.Count + 1)
                Dim Version As Integer
                Dim IsOwner As Boolean
                Dim GotInitialOwnership As Boolean = False

                ' Walk the list from the newest entry back to entry 0, which is the primary lock.
                ' A caller that finds the newest mutex free takes it at once. Otherwise it appends
                ' its own mutex and waits for the one ahead of it. So the entries form a queue,
                ' and each waiter holds exactly one mutex at a time while it moves toward entry 0.
                For Version = Mutexes.Count - 1 To 0 Step -1
                    ' Get the current version of the task running
                    If Not (Mutexes(Version).Key = String.Empty) Then

                        ' This statement will attempt to put a mutex lock on the 
                        ' application. It defaults to not owning it this time.
                        Dim CurrentMutex As New Mutex(True, Mutexes(Version).Key, IsOwner)
                        ' The file stays open with FileShare.None until this caller owns a mutex
                        ' or has added its own entry. Other processes therefore cannot read or
                        ' extend the list while it is being changed.
                        If IsOwner Then
                            Log(3, "Info: Got ownership of mutex [" & Mutexes(Version).Key & "]")

                            ' Close the Xml file if it isn't already closed
                            If LockFileOpen Then
                                Stream.Close()
                                LockFileOpen = False
                                Log(5, "Info: Closed Xml lock file")
                            End If
                        Else
                            ' The current version of the task is running so just wait for it to finish
                            If GotInitialOwnership Then
                                Log(3, "Info: Waiting for release of mutex [" & Mutexes(Version).Key & "]")
                                ' Wait in 30-second slices so that a cancel request is checked at
                                ' least that often while queued.
                                While System.Threading.WaitHandle.WaitAny(New Mutex() {CurrentMutex}, 30000, False) = System.Threading.WaitHandle.WaitTimeout
                                    CheckForCancel()
                                End While
                                Log(3, "Info: Caught release of mutex")
                            Else
                                ' This is better than having a blank entry in the list which needs to get tested for all the time.
                                Dim NewMutexName As String = IIf(LockName = String.Empty, Name, LockName) & Mutexes.Count
                                Mutex(MutexPointer) = New Mutex(True, NewMutexName, IsOwner)
                                MutexPointer += 1
                                Log(3, "Info: Failed to get initial ownership of last mutex in list, adding a new mutex [" & NewMutexName & "]")
                                ' If it already exists it should have been caught in the previous block
                                If IsOwner Then
                                    Mutexes.Add(New KeyNameValue(NewMutexName, Name, Mutexes.Count))
                                    ' The stream is not truncated. The new list overwrites the old
                                    ' content from position 0, which works because entries are
                                    ' only ever appended, so the new text is longer than the old.
                                    WriteMutexListXml(Stream, Mutexes)

                                    ' Close the Xml file if it isn't already closed
                                    Stream.Close()
                                    LockFileOpen = False

                                    Log(3, "Info: Waiting for release of next mutex [" & Mutexes(Version).Key & "]")
                                    While System.Threading.WaitHandle.WaitAny(New Mutex() {CurrentMutex}, 30000, False) = System.Threading.WaitHandle.WaitTimeout
                                        CheckForCancel()
                                    End While
                                    Log(3, "Info: Caught release of mutex")
                                Else
                                    Log("Error: Failed to get ownership of new mutex. FATAL ERROR!")
                                    Return False
                                End If
                            End If
                        End If

                        ' Add the current or next mutex to those being checked on
                        Mutex(MutexPointer) = CurrentMutex
                        ' Hold the mutex just acquired and release the one held before it. When
                        ' the loop ends, the last one stored is entry 0, and it becomes TaskMutex
                        ' until ReleaseTaskLock.
                        If (MutexPointer > 0) Then
                            Log(3, "Info: releasing the previous mutex")
                            Mutex(MutexPointer - 1).ReleaseMutex()
                            Mutex(MutexPointer - 1).Close()
                        End If
                        MutexPointer += 1
                        IsOwner = False
                        GotInitialOwnership = True
                    End If
                Next
                ' Just make sure that the primary mutex is locked down
                TaskMutex = Mutex(MutexPointer - 1)
                LockStatus = TaskLockStatus.Locked
                Log(3, "Info: Got ownership of primary mutex. The task is now locked")
            Catch ex As Exception
                Log("Exception: [GetTaskLock] - " & ex.Message & "] - Failed to lock the task")
                If LockFileOpen AndAlso Stream IsNot Nothing Then Stream.Close()
                If MutexPointer > 0 AndAlso LockStatus = TaskLockStatus.Waiting Then Mutex(MutexPointer - 1).ReleaseMutex()
                LockStatus = TaskLockStatus.Err
                Return False
            End Try
        Else
            Log(5, "Info: Task not set to be locked")
            LockStatus = TaskLockStatus.NoLock
        End If
        Return True
    End Function

    Private Function WriteMutexListXml(ByVal Stream As FileStream, ByVal MutexDetailsList As ArrayList)
        Dim MutexDetails As KeyNameValue
        Log(5, "Info: Creating mutex lock file XML")
        Stream.Position = 0

        Dim Writer As New XmlTextWriter(Stream, Nothing)
        Writer.Indentation = 1
        Writer.IndentChar = vbCr
        ' Indentation is 1, the value of Formatting.Indented, so the output is indented with one
        ' carriage return per level.
        Writer.Formatting = Writer.Indentation
        Writer.WriteStartDocument()
        Writer.WriteComment("This is a mutex list for task - " & IIf(LockName = String.Empty, Name, LockName))
        Writer.WriteStartElement("MutexList")
        For Each MutexDetails In MutexDetailsList
            Writer.WriteStartElement("Mutex")
            Writer.WriteAttributeString("Key", MutexDetails.Key)
            Writer.WriteAttributeString("Value", MutexDetails.Value)
            Writer.WriteAttributeString("Name", MutexDetails.Name)
            Writer.WriteEndElement()
        Next
        Writer.WriteEndElement()
        Writer.WriteEndDocument()
        Writer.Flush()
        Writer = Nothing
    End Function

    Private Function WriteMutexXml(ByVal Stream As FileStream, ByVal MutexDetail As KeyNameValue)
        Log(5, "Info: Creating mutex lock file XML")
        Stream.Position = 0
        Dim Writer As New XmlTextWriter(Stream, Nothing)
        Writer.Indentation = 1
        Writer.IndentChar = vbCr
        Writer.Formatting = Writer.Indentation
        Writer.WriteStartDocument()
        Writer.WriteComment("This is a mutex list for task - " & MutexDetail.Name)
        Writer.WriteStartElement("MutexList")
        Writer.WriteStartElement("Mutex")
        Writer.WriteAttributeString("Key", MutexDetail.Key)
        Writer.WriteAttributeString("Value", MutexDetail.Value)
        Writer.WriteAttributeString("Name", MutexDetail.Name)
        Writer.WriteEndElement()
        Writer.WriteEndElement()
        Writer.WriteEndDocument()
        ' The writer is flushed but not closed, because closing an XmlTextWriter also closes the
        ' stream that GetTaskLock reads back next.
        Writer.Flush()
    End Function
#End Region

#Region " Database querying functions "
    Public Function GetTaskNameId() As Boolean
        Dim Result As Boolean
        Dim ListSQL As String = "EXEC qryRENVATECTask_GetTask " & SQLEncode(Name, False)
        Dim Dataset As DataSet
        Dim ErrorMsg As String = String.Empty

        Result = False
        Log(5, "Info: Getting task ID from the database")

        If RENVATECGeneric.RENVATECGeneric_ListAll(ListSQL, "Task", Dataset, ErrorMsg) Then
            ' Only exactly one row counts. If the column is null, NameId becomes -1. On any other
            ' result it keeps its previous value.
            If Dataset.Tables("Task").Rows.Count = 1 Then
                NameId = MxDataUtility.IntegerValue(Dataset.Tables("Task").Rows(0)("TaskNameId"), -1)
                Description = MxDataUtility.StringValue(Dataset.Tables("Task").Rows(0)("TaskDescription"))
                Result = True
                Log(3, "Info: TaskNameId=[" & NameId & "] TaskDescription=[" & Description & "]")
            End If
        End If

        Return Result

    End Function
    Public Function GetNextRunTime() As Boolean
        Dim Result As Boolean
        Dim ListSQL As String = "EXEC qryRENVATECTask_GetNextStartTime " & SQLEncode(NameId, False)
        Dim Dataset As DataSet
        Dim ErrorMsg As String = String.Empty

        Result = False
        Log(5, "Info: Getting next run time")

        If RENVATECGeneric.RENVATECGeneric_ListAll(ListSQL, "TaskSchedule", Dataset, ErrorMsg) Then
            If Dataset.Tables("TaskSchedule").Rows.Count = 1 Then
                ' A null NextStart returns False and leaves NextRunTime unchanged.
                If Not (Dataset.Tables("TaskSchedule").Rows(0)("NextStart") Is System.DBNull.Value) Then
                    NextRunTime = CDate(Dataset.Tables("TaskSchedule").Rows(0)("NextStart"))
                    Result = True

                    Log(3, "Info: NextRunTime=[" & NextRunTime & "]")
                End If
            End If
        End If

        Return Result

    End Function
    Public Function GetLastRunTime() As Boolean
        Dim Result As Boolean
        Dim ListSQL As String = "EXEC qryRENVATECTask_GetLastRunTime " & SQLEncode(NameId, False)
        Dim Dataset As DataSet
        Dim ErrorMsg As String = String.Empty

        Result = False
        Log(5, "Info: Getting last run time")

        If RENVATECGeneric.RENVATECGeneric_ListAll(ListSQL, "TaskSchedule", Dataset, ErrorMsg) Then
            If Dataset.Tables("TaskSchedule").Rows.Count = 1 Then
                ' A null column keeps the current value rather than clearing it, and the function
                ' still returns True for a single row.
                If Not (Dataset.Tables("TaskSchedule").Rows(0)("LastRunTime") Is System.DBNull.Value) Then
                    LastRunTime = CDate(Dataset.Tables("TaskSchedule").Rows(0)("LastRunTime"))
                End If
                If Not (Dataset.Tables("TaskSchedule").Rows(0)("NextStart") Is System.DBNull.Value) Then
                    NextRunTime = CDate(Dataset.Tables("TaskSchedule").Rows(0)("NextStart"))
                End If

                Result = True

                Log(3, "Info: NextRunTime=[" & NextRunTime & "] LastRunTime=[" & LastRunTime & "]")
            End If
        End If

        Return Result
    End Function
#End Region

#Region " Logging functions "
    Public Function LogStart() As Boolean
        If Not LogEnabled Then Return False

        Dim Success = True
        LogLock.AcquireWriterLock(LogLockTimeout)

        Try
            If String.IsNullOrEmpty(_rootLogPath) Then
                _rootLogPath = ".\log"
            End If

            ' eg. _rootLogPath "d:\foo\log" => "d:\foo\log\2012\04\10\TaskName_20120410.log"
            Dim logDirectory = System.IO.Path.Combine(_rootLogPath, String.Format("{0:yyyy}\{0:MM}\{0:dd}", Now))
            If Not System.IO.Directory.Exists(logDirectory) Then
                System.IO.Directory.CreateDirectory(logDirectory)
            End If

            LogFileName = LogCreateFileName()
            ' Append lets a restart on the same day continue the same file. FileShare.Read lets
            ' others read it while it is written.
            LogStream = New FileStream(System.IO.Path.Combine(logDirectory, LogFileName), FileMode.Append, FileAccess.Write, FileShare.Read)
            LogFile = New StreamWriter(LogStream)

            LogFile.WriteLine(LogPrefix() & "Log Start")
            LogFile.Flush()
        Catch ex As Exception
            Success = False
        End Try

        LogLock.ReleaseWriterLock()

        Return Success
    End Function

    Public Function Log(ByVal LogMsg As String) As Boolean
        If Not LogEnabled Then Return False

        Dim Success = True
        ' If LogStart failed, LogFile is still Nothing. The write then throws and is caught, and
        ' the next call tries LogStart again.
        If LogFile Is Nothing Then
            LogStart()
        ElseIf Not (LogDay = Now.Day) Then
            LogEnd()
            LogStart()
        End If

        ' If the lock is not granted within LogLockTimeout (10,000 ms), AcquireWriterLock throws,
        ' and that exception reaches the caller.
        LogLock.AcquireWriterLock(LogLockTimeout)

        Try
            LogFile.WriteLine(LogPrefix() & LogMsg)
            LogFile.Flush()
        Catch ex As Exception
            Success = False
        End Try

        LogLock.ReleaseWriterLock()

        Return Success
    End Function
    Public Function Log(ByVal LogLevel As Integer, ByVal LogMsg As String)
        ' Lower levels matter more. At the default LogDebugLevel of 2, level 3 messages are
        ' dropped, and level 10 messages appear only when it is 10 or more.
        If LogLevel <= LogDebugLevel Then Call Log(LogMsg)
    End Function
    Public Function LogEnd()
        If Not LogEnabled Then Return False

        LogLock.AcquireWriterLock(LogLockTimeout)

        Try
            If Not (LogFile Is Nothing) Then
                LogFile.WriteLine(LogPrefix() & "Log End")
                LogFile.Flush()
                LogFile.Close()
                LogFile = Nothing
            End If
        Catch ex As Exception
        End Try

        LogLock.ReleaseWriterLock()

    End Function
    Private Function LogCreateFileName() As String
        ' Records the day of the month the file was opened for. Log compares against it to roll
        ' over to a new file.
        LogDay = Now.Day
        Return Name & "_" & Now.ToString("yyyyMMdd") & ".log"
    End Function

    Private Function LogPrefix() As String
        ' The two numbers are the task's process thread and the calling thread. They match when
        ' the message comes from the task's own thread.
        Return Now.ToString(LogDateFormat) & " - " & Name & " - (" & ProcessThreadNumber & "/" & Thread.CurrentThread.GetHashCode() & ") -- "
    End Function
#End Region

#Region " SQL encoding helper functions "
    Protected Function SQLEncode(ByVal sql As String, Optional ByVal IncludeComma As Boolean = True) As String
        ' Quotes are doubled and the value is wrapped in quotes, so it's becomes 'it''s'. With a
        ' comma the trailing space is trimmed first, giving 'Purge', ; without one it stays as
        ' 'Purge' .
        sql = "'" & Replace(sql, "'", "''") & "' "
        If IncludeComma Then sql = Trim(sql) & ", "
        Return sql
    End Function

    Protected Function SQLEncode(ByVal sql As Boolean, Optional ByVal IncludeComma As Boolean = True) As String
        If IncludeComma Then
            SQLEncode = sql.ToString & ", "
        Else
            SQLEncode = sql.ToString
        End If
    End Function

    Protected Function SQLEncode(ByVal sql As Integer, Optional ByVal IncludeComma As Boolean = True) As String
        If IncludeComma Then
            SQLEncode = sql.ToString & ", "
        Else
            SQLEncode = sql.ToString
        End If
    End Function
#End Region

End Class
