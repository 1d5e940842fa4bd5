Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports RENVATEC.Tasks
Imports RENVATEC.Tasks.RENVATECTasks

''' <summary>
''' The Server Manager: creates the tasks that Core.xml lists, each through its own constructor,
''' and runs every task that is ready, once a tick, until stopped (Ctrl+C).
''' Usage: ServerManager [--once] [--run TaskName]... [Core.xml]
''' --once makes one pass, waits for the tasks it started and exits; --run sets a task's status
''' to Immediate, so it runs now whatever its schedule.
''' Core.xml: &lt;Core&gt;&lt;Task Class="TaskMaintenance" Key="Maintenance"&gt;&lt;Arg&gt;...&lt;/Arg&gt;...
''' &lt;Set Field="chkAutoCloseWeeks" Setting="AutoCloseWeeks" /&gt;&lt;/Task&gt;&lt;/Core&gt;: the Args are the
''' constructor's arguments in order; Key names the AutoStart/RunAsync/Log settings of the task;
''' each Set copies a setting into a public field of the task. OnceSeconds="n" on a Task that polls
''' until cancelled has --once cancel it after n seconds of running.
''' </summary>
Public Module ServerManager
    Private ReadOnly TickMilliseconds As Integer = 5000
    Private Stopping As Boolean

    Public Function Main(ByVal args() As String) As Integer
        Dim once = args.Contains("--once")
        Dim immediate = args.Where(Function(a, i) i > 0 AndAlso args(i - 1) = "--run").ToList()
        Dim coreFile = args.Where(Function(a, i) Not a.StartsWith("--") AndAlso Not (i > 0 AndAlso args(i - 1) = "--run")).FirstOrDefault()
        Dim core As New XmlDocument()
        core.Load(If(coreFile, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Core.xml")))

        ' The tasks' services resolve an NHibernate session (IoC.Resolve(Of NHibernate.ISession)).
        Dim sessions As New Lazy(Of NHibernate.ISessionFactory)(Function() New Brinofen.Common.Data.SessionFactoryManager().CreateSessionFactory({GetType(Task).Assembly}))
        StructureMap.ObjectFactory.Configure(Sub(x) x.For(Of NHibernate.ISession)().Use("NHibernate session", Function(c) sessions.Value.OpenSession()))
        Dim tasks As New List(Of Task)
        Dim onceSeconds As New Dictionary(Of Task, Integer)  ' a task that polls until cancelled and its seconds under --once
        For Each node As XmlElement In core.SelectNodes("/Core/Task")
            tasks.Add(CreateTask(node))
            If node.HasAttribute("OnceSeconds") Then onceSeconds(tasks.Last()) = CInt(node.GetAttribute("OnceSeconds"))
        Next
        For Each task In tasks.Where(Function(t) immediate.Contains(t.Name))
            ' A task that starts a worker thread of its own (TaskServer) sets Idle as that thread begins
            ' to wait: Immediate comes after, or the thread would overwrite it.
            Dim worker = CType(GetType(Task).GetField("ProcessThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(task), Thread)
            SpinWait.SpinUntil(Function() worker Is Nothing OrElse Not worker.IsAlive OrElse task.GetCurrentStatus() = TaskStatus.Idle)
            task.Status = TaskStatus.Immediate
        Next
        Console.WriteLine("Server Manager: {0} task(s) from Core.xml", tasks.Count)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Stopping = True
                                           End Sub

        Dim started As New Dictionary(Of Task, Integer)  ' a started task and its RunCount then
        Do
            For Each task In tasks
                If task.ReadyToProcess() Then
                    Console.WriteLine("Server Manager: running {0}", task.Name)
                    task.ProcessTaskThread()
                    started(task) = task.RunCount
                End If
            Next
            If once Then Exit Do
            Thread.Sleep(TickMilliseconds)
        Loop Until Stopping

        If once Then
            ' A started task is busy until its thread leaves the ready and running states; one that
            ' runs on a worker thread of its own (Idle between passes) until its pass has counted.
            Dim busy() As TaskStatus = {TaskStatus.Ready, TaskStatus.Immediate, TaskStatus.Running, TaskStatus.Cancelling, TaskStatus.WaitingForLock}
            While started.Any(Function(t) busy.Contains(t.Key.GetCurrentStatus()) OrElse (t.Key.GetCurrentStatus() = TaskStatus.Idle AndAlso t.Key.RunCount = t.Value))
                ' A poller is cancelled once it has run its OnceSeconds: it ends the pass it is in.
                For Each poller In onceSeconds.Where(Function(p) started.ContainsKey(p.Key) AndAlso p.Key.GetCurrentStatus() = TaskStatus.Running AndAlso Date.Now >= p.Key.StartTime.AddSeconds(p.Value))
                    poller.Key.Cancel()
                Next
                Thread.Sleep(100)
            End While
        End If
        ' The outcome is taken before Close, which may end a task's own worker thread.
        Dim failed = started.Keys.Any(Function(t) t.GetCurrentStatus() = TaskStatus.Err)
        For Each task In tasks
            Console.WriteLine("Server Manager: {0} {1} {2}", task.Name, task.GetCurrentStatus(), task.LastMessage)
            task.Cancel()
            task.Close()
            task.LogEnd()
        Next
        Dim exitCode = If(failed, 1, 0)
        ' Run as the program, it ends here even where a library keeps threads of its own running
        ' (Mono's RabbitMQ messaging keeps its connections open).
        If Assembly.GetEntryAssembly() Is GetType(ServerManager).Assembly Then Environment.Exit(exitCode)
        Return exitCode
    End Function

    ''' <summary>
    ''' Makes the task that one Core.xml element describes and sets it up from the settings.
    ''' </summary>
    Public Function CreateTask(ByVal node As XmlElement) As Task
        Dim taskType = GetType(Task).Assembly.GetTypes().First(Function(t) t.Name = node.GetAttribute("Class"))
        Dim args = node.SelectNodes("Arg").Cast(Of XmlNode)().Select(Function(a) a.InnerText).ToArray()
        ' Of two with as many parameters, the one that takes the task's Name (TaskLabourComplianceAlert's other takes options).
        Dim constructor = taskType.GetConstructors().Where(Function(c) c.GetParameters().Length = args.Length).
            OrderBy(Function(c) If(c.GetParameters().Any(Function(p) p.Name.Equals("Name", StringComparison.OrdinalIgnoreCase)), 0, 1)).First()
        ' A task list argument (TaskProcessMulti's lookup) holds the Tasks nested in the element; they run only as its steps.
        Dim values = constructor.GetParameters().Select(Function(p, i) If(p.ParameterType Is GetType(List(Of Task)),
            node.SelectNodes("Task").Cast(Of XmlElement)().Select(AddressOf CreateTask).ToList(), ConvertTo(args(i), p.ParameterType))).ToArray()
        Dim task = CType(constructor.Invoke(values), Task)

        Dim key = node.GetAttribute("Key")
        task.AutoMode = ServerManagerConfiguration.GetBooleanValue("AutoStart" & key, False)
        task.RunAsync = ServerManagerConfiguration.GetBooleanValue("RunAsync" & key, False)
        task.LogEnabled = ServerManagerConfiguration.GetBooleanValue("Log" & key, False)
        task.Suspend = ServerManagerConfiguration.Suspend
        task.SuspendStart = ServerManagerConfiguration.SuspendStartTime
        task.SuspendEnd = ServerManagerConfiguration.SuspendEndTime
        For Each setting As XmlElement In node.SelectNodes("Set")
            Dim field = taskType.GetField(setting.GetAttribute("Field"))
            field.SetValue(task, ConvertTo(ServerManagerConfiguration.GetStringValue(setting.GetAttribute("Setting"), ""), field.FieldType))
        Next
        Return task
    End Function

    Private Function ConvertTo(ByVal text As String, ByVal type As Type) As Object
        ' Options and a multi-task: WorkOrderTaskSettings (days: area manager, head office, approval),
        ' LabourProcessingSettings (LastN,n: the n labour days to today), the multi-task named by the Arg.
        If type Is GetType(Brinofen.BusinessObjects.WorkOrderTaskOptions) Then
            Dim days = ServerManagerConfiguration.WorkOrderTaskSettings.Split(","c).Select(Function(d) CInt(d)).ToArray()
            Return New Brinofen.BusinessObjects.WorkOrderTaskOptions With {.AreaManagerPeriod = days(0), .HeadOfficePeriod = days(1), .AutomaticApprovalPeriod = days(2)}
        End If
        If type Is GetType(Brinofen.BusinessObjects.Labour.LabourProcessingOptions) Then
            Dim lastN = CInt(ServerManagerConfiguration.LabourProcessingSettings.Split(","c)(1))
            Return New Brinofen.BusinessObjects.Labour.LabourProcessingOptions With {.SelectedStartDate = Date.Today.AddDays(1 - lastN), .SelectedEndDate = Date.Today}
        End If
        If type Is GetType(Brinofen.BusinessObjects.MultiTask) Then Return Brinofen.Services.MultiTaskService.GetByName(text)
        If type.IsEnum Then Return [Enum].Parse(type, text)
        ' A data import task's settings are read from the database by the task's name.
        If type Is GetType(Brinofen.BusinessObjects.DataImportTask) Then Return Brinofen.Services.TaskService.GetDataImport(text)
        ' A Compris TLog task is given by the name of its definition (tbTaskComprisTLog).
        If type Is GetType(Brinofen.BusinessObjects.ComprisTLogTask) Then Return Brinofen.Services.TaskService.GetComprisTLog().First(Function(t) t.TaskName = text)
        ' A list argument (String()) is written as one comma-separated Arg.
        If type.IsArray Then Return text.Split(","c)
        If type Is GetType(List(Of Integer)) Then Return text.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(id) CInt(id)).ToList()
        ' An XSLT export task is built from its stored definition of that name (a bare one when none is stored).
        If type Is GetType(Brinofen.BusinessObjects.XSLTExportTask) Then Return If(Brinofen.Services.TaskService.GetXSLTExport(text), New Brinofen.BusinessObjects.XSLTExportTask With {.TaskName = text})
        Return Convert.ChangeType(text, type, Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
