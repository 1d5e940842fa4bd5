Imports System.Threading
Imports RENVATEC.Tasks.RENVATECTasks

''' <summary>The Server Manager schedules, locks, logs and runs the tasks of Core.xml.</summary>
Public Class ServerManagerTests
    ''' <summary>
    ''' Each instance gets its own new temp folder, so the Core.xml, lock files and logs of one test
    ''' never meet another's.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()

    ''' <summary>
    ''' Finds the task's id by name through qryRENVATECTask_GetTask and adds a schedule row with
    ''' NextStart that many minutes from now and a 60-minute interval; -1 makes the task already
    ''' due, while 60 or 90 keeps it in the future.
    ''' </summary>
    Private Function Schedule(ByVal name As String, ByVal nextStartMinutes As Integer) As Integer
        Dim id = CInt(Scalar("SELECT ""TaskNameId"" FROM qryRENVATECTask_GetTask(@p0)", name))
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart, IntervalMinutes) VALUES (@p0, now()::timestamp + make_interval(mins => @p1), 60)", id, nextStartMinutes)
        Return id
    End Function

    <Fact>
    Public Sub OnePassRunsTheDueTaskAndMovesItsSchedule()
        ' GUID suffixes keep task names unique, so rows that earlier runs left in the shared
        ' database never match.
        Dim due = "Due" & Guid.NewGuid().ToString("N"), later = "Later" & Guid.NewGuid().ToString("N")
        ' Due's NextStart lies a minute in the past and Later's an hour ahead, so one pass should
        ' pick up Due alone.
        Dim dueId = Schedule(due, -1), laterId = Schedule(later, 60)
        ' Setting names join the AutoStart and Log prefixes to each Task element's Key, so only
        ' Due has logging on.
        UseSettings("AutoStartDue", "True", "LogDue", "True", "AutoStartLater", "True")
        Dim log = Path.Combine(Folder, "log")

        ' After class and key, the Args are the task name, log folder, working folder and "True";
        ' both tasks go into one Core.xml and one pass.
        Assert.Equal(0, RunServerManager(Folder, TaskElement("TaskEmployeeTransfer", "Due", due, log, Folder, "True"),
                                         TaskElement("TaskEmployeeTransfer", "Later", later, log, Folder, "True")))

        ' Due's row must now have a LastRunTime and a NextStart moved past now, while Later's
        ' LastRunTime stays NULL.
        Assert.NotNull(Scalar("SELECT LastRunTime FROM tbTaskSchedule WHERE TaskNameId = @p0 AND NextStart > now()", dueId))
        Assert.Equal(DBNull.Value, Scalar("SELECT LastRunTime FROM tbTaskSchedule WHERE TaskNameId = @p0", laterId))
        ' Single() fails when the log is missing or duplicated; the name_*.log file may sit in a
        ' subfolder of log.
        Dim logFile = Directory.GetFiles(log, due & "_*.log", SearchOption.AllDirectories).Single()
        Assert.Contains("Info: Task completed", File.ReadAllText(logFile))
        ' The lock file is named after the task, is kept in the working folder and is still there
        ' after the run.
        Assert.True(File.Exists(Path.Combine(Folder, due & "_Lock.xml")))
    End Sub

    <Fact>
    Public Sub ImmediateRunsATaskThatIsNotDueMovingItsScheduleOnAndSuspendStopsAnother()
        Dim name = "Now" & Guid.NewGuid().ToString("N"), suspended = "Sus" & Guid.NewGuid().ToString("N")
        ' Now is 90 minutes from due and Sus was due a minute ago, so only the --run request can
        ' start Now.
        Dim id = Schedule(name, 90), suspendedId = Schedule(suspended, -1)
        ' NextStart is read before the run, so the move can be checked against it.
        Dim nextStart = CDate(Scalar("SELECT NextStart FROM tbTaskSchedule WHERE TaskNameId = @p0", id))
        ' The suspend window from 00:00 to 23:59 covers nearly the whole day and holds back the
        ' due Sus task.
        UseSettings("AutoStartNow", "True", "AutoStartSus", "True", "Suspend", "True", "SuspendStartTime", "00:00", "SuspendEndTime", "23:59")
        Dim core = Path.Combine(Folder, "Core.xml")
        ' Core.xml is written here, not through RunServerManager, because Main must also get the
        ' --run argument.
        Call New XElement("Core", TaskElement("TaskEmployeeTransfer", "Now", name, Folder, Folder, "False"),
                          TaskElement("TaskEmployeeTransfer", "Sus", suspended, Folder, Folder, "False")).Save(core)

        Assert.Equal(0, RENVATEC.ServerManager.ServerManager.Main({"--once", "--run", name, core}))

        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastRunTime FROM tbTaskSchedule WHERE TaskNameId = @p0", id))
        ' A run ahead of NextStart moves it on by one interval (60 minutes), never back.
        Assert.Equal(nextStart.AddMinutes(60), CDate(Scalar("SELECT NextStart FROM tbTaskSchedule WHERE TaskNameId = @p0", id)))
        Assert.Equal(DBNull.Value, Scalar("SELECT LastRunTime FROM tbTaskSchedule WHERE TaskNameId = @p0", suspendedId))
    End Sub

    <Fact>
    Public Sub TheLockHoldsASecondRunUntilTheFirstReleasesIt()
        Dim name = "Lock" & Guid.NewGuid().ToString("N")
        Dim id = Schedule(name, -1)
        UseSettings()
        ' Both objects use the same name and folder, so they contend for the same lock file.
        Dim first As New TaskEmployeeTransfer(name, Folder, Folder, True), second As New TaskEmployeeTransfer(name, Folder, Folder, True)
        second.AutoMode = True
        ' locked tells the test that the holder has the lock, and release tells the holder to let
        ' it go.
        Dim locked As New ManualResetEvent(False), release As New ManualResetEvent(False)
        Dim holder As New Thread(Sub()
                                     first.GetTaskLock()
                                     locked.Set()
                                     release.WaitOne()
                                     first.ReleaseTaskLock()
                                 End Sub)
        holder.Start()
        ' The test waits until the lock is held before the second task tries to run.
        locked.WaitOne()

        Assert.True(second.ReadyToProcess())
        second.ProcessTaskThread()
        ' After 1.5 s the second run must still be waiting, and the schedule must not yet show a
        ' run.
        Thread.Sleep(1500)
        Assert.Equal(TaskLockStatus.Waiting, second.LockStatus)
        Assert.Equal(DBNull.Value, Scalar("SELECT LastRunTime FROM tbTaskSchedule WHERE TaskNameId = @p0", id))

        release.Set()
        ' Polls for up to 10 s for the run to complete once the lock is freed.
        SpinWait.SpinUntil(Function() second.GetCurrentStatus() = TaskStatus.Completed, 10000)
        Assert.Equal(TaskStatus.Completed, second.GetCurrentStatus())
        Assert.NotEqual(DBNull.Value, Scalar("SELECT LastRunTime FROM tbTaskSchedule WHERE TaskNameId = @p0", id))

        ' A lock file that does not parse fails the lock, and the file is closed again.
        File.WriteAllText(Path.Combine(Folder, name & "_Lock.xml"), "x")
        Assert.False(CBool(second.GetTaskLock()))
        File.WriteAllText(Path.Combine(Folder, name & "_Lock.xml"), "")
    End Sub

    <Fact>
    Public Sub ARunCancelledWhileItWaitsForTheLockEndsCancelled()
        Dim name = "Cancel" & Guid.NewGuid().ToString("N")
        UseSettings()
        Dim holder As New TaskMaintenance(name, Folder, Folder, True), task As New TaskMaintenance(name, Folder, Folder, True)
        holder.GetTaskLock()
        task.ProcessTaskThread()
        ' Waits for up to 10 s until the worker is blocked on the lock held by holder.
        SpinWait.SpinUntil(Function() task.LockStatus = TaskLockStatus.Waiting, 10000)
        ' Cancel is called while the worker is still waiting, before the lock is released.
        task.Cancel()
        holder.ReleaseTaskLock()

        ' Reads the private ProcessThread field of the Task base type through reflection, so the
        ' worker thread can be joined for up to 10 s.
        Assert.True(CType(GetType(Task).GetField("ProcessThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(task), Thread).Join(10000))
        Assert.Equal(TaskStatus.Cancelled, task.GetCurrentStatus())
    End Sub
End Class
