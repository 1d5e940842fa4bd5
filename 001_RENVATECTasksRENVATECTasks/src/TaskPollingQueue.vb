' Works one message queue as a task, so that a single task processes a given queue across servers
' and on this machine. The constructor resolves the queue name through MxMessageQueue and can
' register the task in the database; WriteToDatabase, UpdateDatabase and DeleteFromDatabase then
' share the NameId it sets. ProcessTask takes a cross-server token and a machine-wide named mutex,
' then loops reading messages. It sends each message by type to a POS, T&A, inventory or summary
' handler, or to the message's own PerformAction, and then purges it or moves it to an error
' queue. Counters updated in the loop feed the rate and queue-length status text built by
' PollingQueueMessage.
Imports System.Messaging
Imports System.Data.SqlClient
Imports System.Text
Imports Brinofen.Common
Imports Brinofen.BusinessObjects
Imports Brinofen.ARTS.BusinessObjects
Imports RENVATEC.Utilities
Imports RENVATEC.Generic
Imports RENVATEC.POS
Imports Brinofen.MessageQueuing
Imports Brinofen.MessageQueuing.Interfaces
Imports Brinofen.MessageQueuing.Queues
Imports Brinofen.Services
Imports Brinofen.Services.BaseSystem.Queues
Imports Brinofen.Services.Labour

Public Class TaskPollingQueue
    Inherits Task

#Region "Thread Handling"
    ''' <summary>
    ''' Named mutex created in ProcessTask under Global\, so a second task on this machine cannot
    ''' work the same queue; it is closed in ProcessTask's outer Finally.
    ''' </summary>
    Private QueueMutex As System.Threading.Mutex

#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Read once when the task is built, from the customisation service; MaxRunTime replaces zero
    ''' or less with 30.
    ''' </summary>
    Private _maxRunTime As Long = Brinofen.Services.CustomisationService.GetCustomisation(Brinofen.BusinessObjects.MxCustomisation.CustomisationFunction.TaskPollingMaxRunTime, 0, Nothing)
    Private Const NumDaysToLeaveOnJournalQueue As Integer = 14
    Private Const MaxPurgeRunTimeSeconds As Long = 5
    Private TotalTransCount As Long 'How many transactions processed by this task    
    Private _configurationService As Brinofen.Services.Interfaces.IConfigurationService
#End Region

#Region "Rate & Status Approximation"

    ''' <summary>
    ''' Sample figures cover the time since the last CalculateTransactionRates call, running figures
    ''' the time since the last ResetRateCounters; a count of -1 means no window has started, which
    ''' forces the rate to 0.
    ''' </summary>
    Private sampleStartTime As DateTime
    Private sampleTransCount As Long = -1
    Private sampleRate As Long = 0
    Private runningStartTime As DateTime
    Private runningTransCount As Long = -1
    Private runningRate As Long = 0

    ''' <summary>
    ''' Inbound counts hold the queue length at the start of a window, from which arrivals are
    ''' worked out as current length plus processed minus that start length.
    ''' </summary>
    Private sampleInboundTransCount As Long = -1
    Private sampleInboundRate As Long = 0
    Private runningInboundTransCount As Long = -1
    Private runningInboundRate As Long = 0


    ''' <summary>
    ''' Set by the first message after a reset and cleared by ResetRateCounters; PollingQueueMessage
    ''' recalculates rates only while it is True.
    ''' </summary>
    Private isRunning As Boolean = False

#End Region

#Region "Queue Properties"
    ''' <summary>
    ''' Time of the last CountQueue; the loop recounts once QueueCountInterval seconds have passed
    ''' since it.
    ''' </summary>
    Private QueueLastCount As Date
    Public QueueTimeout As Long         'Timeout in seconds on polling queue task
    ''' <summary>
    ''' Seconds between queue recounts and status updates in the loop.
    ''' </summary>
    Public QueueCountInterval As Long = 5
    Public QueueCount As Long           'Number of messages in polling queue 

    ''' <summary>
    ''' Lengths of the sales, T&amp;A and inventory error queues, refreshed by CountErrorQueues and
    ''' shown in the status only when above zero.
    ''' </summary>
    Public ErrorQueueCount_Sales As Long
    Public ErrorQueueCount_TA As Long
    Public ErrorQueueCount_Inventory As Long
    Private DatabaseName As String
#End Region

#Region "Public Variables"

    Private _queueName As String
    Public Property QueueName() As String
        Get
            Return _queueName
        End Get
        Set(ByVal value As String)
            _queueName = value
        End Set
    End Property

    Private _instanceNo As Short
    Public Property InstanceNo() As Short
        Get
            Return _instanceNo
        End Get
        Set(ByVal value As Short)
            _instanceNo = value
        End Set
    End Property
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Sub New(ByVal Name As String,
                   ByVal LogPath As String,
                   ByVal LockFilePath As String,
                   ByVal LockTask As Boolean,
                   ByVal Description As String,
                   ByVal QueueName As String,
                   ByVal Timeout As Long,
                   ByVal RunAsync As Boolean,
                   ByVal AutoStart As Boolean,
                   ByVal LogLevel As Integer,
                   ByVal DatabaseName As String,
                   ByVal instanceNo As Short,
                   Optional ByVal AddToDatabase As Boolean = True)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
        Me.Description = Description
        Me._queueName = QueueName
        Me.QueueTimeout = Timeout
        Me.RunAsync = RunAsync
        Me.AutoMode = AutoStart
        Me.LogDebugLevel = LogLevel
        Me.DatabaseName = DatabaseName
        Me.InstanceNo = instanceNo

        ' MxMessageQueue resolves the given name, and its QueueName replaces _queueName so counts,
        ' the token and the database row all use the resolved form.
        Dim pollQueueDef As New MxMessageQueue(Of IMxMessage)(Me._queueName)
        Me._queueName = pollQueueDef.QueueName

        Me.LogEnabled = True
        LogStart()

        ' Passing False skips registration, so NameId is not set by this constructor.
        If AddToDatabase Then
            WriteToDatabase()
        End If
    End Sub

    ''' <summary>
    ''' offsetAdjust is in milliseconds and moves the window's end back; the loop passes the length
    ''' of a receive that timed out so idle waiting is left out of the rates.
    ''' </summary>
    Private Sub CalculateTransactionRates(Optional ByVal offsetAdjust As Double = 0)
        ' We know we only do this while running...

        Dim endTime As Date = Now.Subtract(New TimeSpan(0, 0, 0, 0, offsetAdjust))

        'Rates calculated in transactions per minute
        Dim inboundTransCount As Long = MessageUtility.CountMessageQueue(Me._queueName)

        ' Needs a window of at least 1 ms and a started count, avoiding division by zero; 120
        ' transactions over 2.0 minutes gives 60 per minute, stored as Long.
        If endTime.Subtract(sampleStartTime).TotalMilliseconds >= 1 AndAlso sampleTransCount >= 0 Then
            sampleRate = sampleTransCount / endTime.Subtract(sampleStartTime).TotalMinutes
        Else
            sampleRate = 0
        End If

        If endTime.Subtract(runningStartTime).TotalMilliseconds >= 1 AndAlso runningTransCount >= 0 Then
            runningRate = runningTransCount / endTime.Subtract(runningStartTime).TotalMinutes
        Else
            runningRate = 0
        End If

        If endTime.Subtract(sampleStartTime).TotalMilliseconds >= 1 AndAlso sampleInboundTransCount >= 0 Then
            ' Arrivals are current length plus processed minus start length: start 500, processed
            ' 100, now 450 gives 50 arrivals, or 100 per minute over 0.5 minutes.
            sampleInboundRate = (inboundTransCount + sampleTransCount - sampleInboundTransCount) / endTime.Subtract(sampleStartTime).TotalMinutes
        Else
            sampleInboundRate = 0
        End If

        If endTime.Subtract(runningStartTime).TotalSeconds >= 1 AndAlso runningInboundTransCount >= 0 Then
            runningInboundRate = (inboundTransCount + runningTransCount - runningInboundTransCount) / endTime.Subtract(runningStartTime).TotalMinutes
        Else
            runningInboundRate = 0
        End If

        ' Starts the next sample window at endTime with the current queue length as its inbound
        ' baseline, while the running figures keep accumulating.
        sampleStartTime = endTime
        sampleTransCount = 0
        sampleInboundTransCount = inboundTransCount

    End Sub

    ''' <summary>
    ''' Appends a bracketed average/current pair; each part appears only when non-negative unless
    ''' AllowNegativeRate, and nothing is added when both are negative. AvgRate 60 and SpotRate 45
    ''' give "; [Rate/min: (60 avg); 45 now]".
    ''' </summary>
    Private Sub AddRate(ByVal header As String, ByVal AvgRate As Long, ByVal SpotRate As Long, ByVal sb As StringBuilder, Optional ByVal AllowNegativeRate As Boolean = False)
        If AllowNegativeRate OrElse AvgRate >= 0 OrElse SpotRate >= 0 Then
            sb.AppendFormat("; [{0}: ", header)
            If AllowNegativeRate OrElse AvgRate >= 0 Then
                sb.AppendFormat("({0} avg)", AvgRate)
            End If
            If AllowNegativeRate OrElse SpotRate >= 0 Then
                sb.AppendFormat("; {0} now", SpotRate)
            End If
            sb.Append("]")
        End If
    End Sub

    ''' <summary>
    ''' Builds the status text from QueueCount, TotalTransCount, the error queue counts and the
    ''' rates; any exception empties the builder, so the status becomes an empty string.
    ''' </summary>
    Private Function PollingQueueMessage() As String
        Dim sb As New StringBuilder
        Try
            sb.AppendFormat("Queue length: {0}", QueueCount.ToString)
            If TotalTransCount > 0 Then
                sb.AppendFormat("; Processed: {0}", TotalTransCount)
            End If

            If isRunning Then
                ' Recalculating also starts a new sample window, so the current rate covers the
                ' time since the previous status update.
                CalculateTransactionRates()
            End If

            If ErrorQueueCount_Sales > 0 OrElse
                ErrorQueueCount_Inventory > 0 OrElse
                ErrorQueueCount_TA > 0 Then
                sb.Append("; [Errors: ")
                If ErrorQueueCount_Sales > 0 Then
                    sb.AppendFormat("Sales: {0}; ", ErrorQueueCount_Sales)
                End If
                If ErrorQueueCount_Inventory > 0 Then
                    sb.AppendFormat("Inventory: {0};  ", ErrorQueueCount_Inventory)
                End If
                If ErrorQueueCount_TA > 0 Then
                    sb.AppendFormat("T/A: {0}", ErrorQueueCount_TA)
                End If
                sb.Append("]")
            End If

            AddRate("Rate/min", runningRate, sampleRate, sb)
            AddRate("Inbound/min", runningInboundRate, sampleInboundRate, sb)
            ' Processed minus inbound; a negative value means the queue is growing, so negatives
            ' are shown.
            AddRate("Relative/min", runningRate - runningInboundRate, sampleRate - sampleInboundRate, sb, True)
        Catch ex As Exception
            sb.Length = 0
        End Try
        Return sb.ToString

    End Function


    Public Overrides Function GetQueueName() As String
        Return Me._queueName
    End Function

    Public Overrides Sub ProcessTask()
        Try
            ' Without a queue name the task returns before SetTaskRunning, but the outer Finally
            ' still completes it unless its status is Err.
            If _queueName = String.Empty Then
                Return
            End If
            If SetTaskRunning() = False Then Exit Sub

#Region "Thread Handling to allow only ONE task in the process of processing a queue on a server"

            Dim rs As Boolean
            ' Machine\queue form with local aliases replaced by this machine's name, so every
            ' server names the same queue the same way for the token.
            Dim fullyQualifiedQueue As String = GetFQQueueName()

            Dim tokenMutex = fullyQualifiedQueue
            ' Cross-server token keyed by the queue, this machine's lower-case name and
            ' InstanceNo; if another server holds it, the task completes without processing.
            If Not Brinofen.Services.BaseSystem.Queues.QueueManagerService.GetToken(tokenMutex, Environment.MachineName.Trim.ToLower, InstanceNo) Then
                Me.SetStatusMsg("This task cannot be started because the message queue is being processed on another server")
                SetTaskCompleted()
                Return
            End If
            ' Backslash is reserved in kernel object names after the Global\ prefix, so
            ' server1\private$\sales becomes server1-private$-sales.
            tokenMutex = tokenMutex.Replace("\", "-")

            ' Global\ makes the mutex visible across sessions on this machine; rs comes back True
            ' only when this call created it, and so owns it.
            QueueMutex = New System.Threading.Mutex(True, String.Format("Global\{0}", tokenMutex), rs)

            If Not rs Then
                Me.SetStatusMsg("This task cannot be started because the message queue is being processed by another polling queue task")
                SetTaskCompleted()
                Return
            End If

            ' From here on the queue token is held, and the matching Finally releases it however
            ' the loop ends.
            Try
#End Region


                Dim pollQueueDef As New MxMessageQueue(Of IMxMessage)(Me._queueName)
                Me._queueName = pollQueueDef.QueueName

                ' Format name that is appended to message ids so they are unique per queue.
                Dim fullQueueName As String = pollQueueDef.FormatName

                Me.TotalTransCount = 0  ' Reset for this "processing" session
                ResetRateCounters()

                ' These need to be here just to get something when the task is started up...
                CountQueue()
                ' Counts are taken first so the first status has real numbers; the
                ' ResetRateCounters call after the status keeps the counting time out of the first
                ' rates.
                CountErrorQueues()

                Me.SetStatusMsg(PollingQueueMessage)
                ResetRateCounters()


                Dim msg As IMxMessage
                Dim polledMsg As Message
                Dim startPeek As Date
                Dim reprocess As Boolean = False
                ' Each pass waits up to QueueTimeout for one message; the loop ends on cancel or
                ' when MaxRunTime is reached.
                While Not Cancelled
                    startPeek = Now
                    ' Reads the next message without removing it; it leaves the queue only through
                    ' PurgeMessage or MoveMessageToErrorQueue, and no branch does either when an
                    ' exception is caught.
                    If pollQueueDef.ReceiveNextAndLeave(msg, Me.QueueTimeout, polledMsg) Then
                        reprocess = False
                        Try
                            ' Adds the queue's format name to the message Id, so the same Id
                            ' in two queues gives different ids.
                            Dim uniqueMessageId As Object = String.Format("{0}-{1}", polledMsg.Id, fullQueueName)
                            If Not msg Is Nothing Then
                                ' The first message after an idle spell restarts the rate windows,
                                ' so idle time is not averaged in.
                                If Not isRunning Then
                                    ' Set the rate counters
                                    ResetRateCounters()
                                    isRunning = True
                                End If


                                If TypeOf (msg) Is mxPolledData_Message Then
                                    ' True purges the message and logs its entity and polled date
                                    ' to the monitor; False moves it to this queue's error queue.
                                    If ProcessData(DirectCast(msg, mxPolledData_Message), polledMsg.Priority, uniqueMessageId) Then
                                        pollQueueDef.PurgeMessage(polledMsg)
                                        MonitorService.LogData(msg.EntityId, MonitorService.ServiceType.Polling, MonitorService.ServiceFunction.ProcessPollPOS, Format(msg.PolledDate, "dd-MMM-yyyy HH:mm"), MonitorService.LogMethod.Appended, True)
                                    Else
                                        pollQueueDef.MoveMessageToErrorQueue(polledMsg, Me._queueName)

                                        Log(LogLevels.LogBasic, "Error: Failed to process POS transaction:[" & polledMsg.Id & "]")
                                    End If
                                ElseIf TypeOf (msg) Is mxPolledData_TA_Message Then
                                    ' Handle T&A Messages

                                    If ProcessDataTA(DirectCast(msg, mxPolledData_TA_Message)) Then
                                        pollQueueDef.PurgeMessage(polledMsg)
                                        MonitorService.LogData(msg.EntityId, MonitorService.ServiceType.Polling, MonitorService.ServiceFunction.ProcessPollPOS, Format(msg.PolledDate, "dd-MMM-yyyy HH:mm"), MonitorService.LogMethod.Appended, True)
                                    Else
                                        ' T&A failures pass msg.UserInfo, not the queue name, to
                                        ' MoveMessageToErrorQueue.
                                        pollQueueDef.MoveMessageToErrorQueue(polledMsg, msg.UserInfo)
                                        Log(LogLevels.LogBasic, "Error: Failed to process POS transaction:[" & polledMsg.Id & "]")
                                    End If


                                ElseIf TypeOf (msg) Is MxPolledData_Inventory_Message Then
                                    ' Handle inventory messages

                                    If ProcessDataInventorySales(DirectCast(msg, MxPolledData_Inventory_Message)) Then
                                        pollQueueDef.PurgeMessage(polledMsg)
                                        MonitorService.LogData(msg.EntityId, MonitorService.ServiceType.Polling, MonitorService.ServiceFunction.ProcessPollPOS, Format(msg.PolledDate, "dd-MMM-yyyy HH:mm"), MonitorService.LogMethod.Appended, True)
                                    Else
                                        pollQueueDef.MoveMessageToErrorQueue(polledMsg, Me._queueName)
                                        Log(LogLevels.LogBasic, "Error: Failed to process POS transaction:[" & polledMsg.Id & "]")
                                    End If
                                ElseIf TypeOf (msg) Is MxPolledData_Summary_Message Then
                                    ' Handle ARTS & Standardized POS Summary messages

                                    If Brinofen.Polling.Polling.Process(DirectCast(msg, MxPolledData_Summary_Message), polledMsg.Priority) Then
                                        pollQueueDef.PurgeMessage(polledMsg)
                                        MonitorService.LogData(msg.EntityId, MonitorService.ServiceType.Polling, MonitorService.ServiceFunction.ProcessPollPOS, Format(msg.PolledDate, "dd-MMM-yyyy HH:mm"), MonitorService.LogMethod.Appended, True)
                                    Else
                                        pollQueueDef.MoveMessageToErrorQueue(polledMsg, Me._queueName)
                                        Log(LogLevels.LogBasic, "Error: Failed to process POS transaction:[" & polledMsg.Id & "]")
                                    End If

                                Else

                                    ' Any other message type handles itself through PerformAction,
                                    ' given the raw message and this task, and its result decides
                                    ' what happens to the message.
                                    Select Case msg.PerformAction(polledMsg, Me)
                                        Case ActionResult.Success
                                            pollQueueDef.PurgeMessage(polledMsg)

                                        Case ActionResult.Error
                                            pollQueueDef.MoveMessageToErrorQueue(polledMsg, Me._queueName)

                                        Case ActionResult.Reprocess
                                            reprocess = True

                                            'Message has been sent to the queue again - so we get it again. 
                                            'If autocommit had any effect, the message would be replicated twice on the queue
                                            'when it's received again 
                                            ' Do not purge these - that is the beauty of no auto-commit.

                                        Case ActionResult.Completed
                                            ' Completed purges the message but, like Reprocess,
                                            ' keeps it out of the processed counts.
                                            pollQueueDef.PurgeMessage(polledMsg)
                                            reprocess = True

                                        ' Any other result leaves the message on the queue, yet it
                                        ' is still counted as processed.
                                        Case Else

                                    End Select

                                End If
                            End If
                        Catch ex As System.Exception
                            ' Logged and swallowed so one bad message does not end the loop;
                            ' reprocess stays False, so the message is counted.
                            MxLogger.LogError(MxLogger.LogCategory.Polling, MxLogger.EventId.PollingQueueError, 0, "PollingQueue Task error - ProcessTask", Nothing, "{0}", ex)
                        End Try

                        If Not reprocess Then
                            ' An unsuccessful transaction is still processed by the task
                            Me.TotalTransCount += 1

                            Me.runningTransCount += 1
                            Me.sampleTransCount += 1
                        End If
                    Else
                        ' Nothing to receive
                        If isRunning Then
                            Dim stopPeek As Date = Now
                            'Update current stats
                            Dim expiry As TimeSpan = stopPeek.Subtract(startPeek)
                            ' Moves the window's end back by the length of the timed-out wait
                            ' before the rates are stored.
                            CalculateTransactionRates(expiry.TotalMilliseconds)
                        End If

                        ' Resets both windows and isRunning after each empty receive, so the rates
                        ' just stored stay in the status until the next message starts a fresh
                        ' window.
                        ResetRateCounters()
                    End If
                    ' Queue counts and status refresh at most once per QueueCountInterval seconds,
                    ' checked after every receive or timeout.
                    If Now - QueueLastCount >= TimeSpan.FromSeconds(QueueCountInterval) Then
                        CountQueue()
                        CountErrorQueues()
                        Me.SetStatusMsg(PollingQueueMessage)
                    End If

                    ' Checked once per pass, so a run can overrun MaxRunTime by up to one
                    ' QueueTimeout wait plus one message's handling.
                    If DateDiff(DateInterval.Minute, Me.StartTime, Now) >= Me.MaxRunTime Then
                        Exit While
                    End If

                End While
#Region "ThreadMutex"
            Finally
                ' Releases the cross-server token on every exit from the inner Try, exceptions
                ' included.
                Brinofen.Services.BaseSystem.Queues.QueueManagerService.ReleaseToken(fullyQualifiedQueue)
            End Try
        Catch ex As Exception
            Me.Log(LogLevels.LogBasic, "Exception: [ProcessTask] " & ex.Message)
        Finally
            ' Closes the mutex only if one was created; this Finally also runs on each early
            ' Return above.
            If Not Me.QueueMutex Is Nothing Then Me.QueueMutex.Close()
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
#End Region
        End Try
    End Sub

    ''' <summary>
    ''' Minutes; a customised value of zero or less is replaced by 30 and kept.
    ''' </summary>
    Private ReadOnly Property MaxRunTime As Long
        Get
            If Me._maxRunTime <= 0 Then
                Me._maxRunTime = 30 'this is the default max run time
            End If
            Return Me._maxRunTime
        End Get
    End Property

    ''' <summary>
    ''' Zeroes both counts, starts both windows now, takes the current queue length as the inbound
    ''' baseline for both, and clears isRunning.
    ''' </summary>
    Private Sub ResetRateCounters()
        sampleTransCount = 0
        sampleStartTime = Now

        runningTransCount = 0
        runningStartTime = Now

        sampleInboundTransCount = MessageUtility.CountMessageQueue(Me._queueName)
        runningInboundTransCount = sampleInboundTransCount

        isRunning = False
    End Sub

    Private Sub CountQueue()
        QueueLastCount = Now
        Me.QueueCount = MessageUtility.CountMessageQueue(Me._queueName)
    End Sub

    ''' <summary>
    ''' Each error queue name is derived from a new message of that type, so sales, T&amp;A and
    ''' inventory each get their own count.
    ''' </summary>
    Private Sub CountErrorQueues()

#Region "Error Queue Handling"
        Dim queueDef As New MxMessageQueue(Of IMxMessage)

        'Counts for message queues for error queue
        Me.ErrorQueueCount_Sales = MessageUtility.CountMessageQueue(queueDef.ErrorQueueName(New mxPolledData_Message))
        Me.ErrorQueueCount_TA = MessageUtility.CountMessageQueue(queueDef.ErrorQueueName(New mxPolledData_TA_Message))
        Me.ErrorQueueCount_Inventory = MessageUtility.CountMessageQueue(queueDef.ErrorQueueName(New MxPolledData_Inventory_Message))

#End Region
    End Sub

    ''' <summary>
    ''' Splits the format name into machine and queue parts; "." or "localhost" become this
    ''' machine's lower-case name, so "." and "private$\sales" on server1 give
    ''' "server1\private$\sales".
    ''' </summary>
    Private Function GetFQQueueName() As String
        Dim machineName As String = String.Empty
        Dim queuePart As String = String.Empty

        Brinofen.MsmqLibs.MsmqHelper.ParseFormatName(Me._queueName, machineName, queuePart)
        If machineName.Trim.ToLower = "." Or machineName.Trim.ToLower = "localhost" Then
            machineName = System.Environment.MachineName.Trim.ToLower
        End If

        Return $"{machineName}\{queuePart}"
    End Function

    ''' <summary>
    ''' Resolved from the IoC container on first use and then reused.
    ''' </summary>
    Private ReadOnly Property ConfigurationService As Brinofen.Services.Interfaces.IConfigurationService
        Get
            If _configurationService Is Nothing Then
                _configurationService = Brinofen.Common.IoC.Resolve(Of Brinofen.Services.Interfaces.IConfigurationService)()
            End If
            Return _configurationService
        End Get
    End Property

    Private Function LabourVersion(ByVal entityId As Long) As Integer
        Return ConfigurationService.GetConfigurationInteger(ConfigurationEnum.Version, entityId)
    End Function

    Public Function ProcessData(ByVal data As mxPolledData_Message, ByVal priority As MessagePriority, ByVal uniqueMessageId As String) As Boolean
        'takes the polled POS txn and processes it

        Dim ds As DataSet = data.GetTransaction
        Return POSProcessing.ProcessPOSTransaction(data.EntityId, data.POSTypeId, ds, priority, uniqueMessageId)

    End Function

    Public Function ProcessDataTA(ByVal data As mxPolledData_TA_Message) As Boolean

        'takes the polled POS txn and processes it
        Dim result As Boolean
        Dim labourVersionNo As Integer = 0

        Try
            ' A failed version lookup is logged, not thrown, and labourVersionNo stays 0.
            labourVersionNo = LabourVersion(data.EntityId)
        Catch ex As Exception
            MxLogger.LogError(MxLogger.LogCategory.Polling, MxLogger.EventId.LabourGeneral, 0, "Labour", Nothing, "Exception occurred getting labour version. Exception: {0}",
                              ex.ToString)
        End Try

        If labourVersionNo = Brinofen.BusinessObjects.Labour.LabourVersion.TimePunches Then
            Try
                ' ToUpper makes "p" count too; any other attendance type is saved as a time punch,
                ' and an exception from either save returns False.
                If data.AttendanceType.ToUpper = "P" Then ' Employee Tip
                    EmployeeTipService.SaveFromPos(data.EntityId, data.ClerkId, data.ClerkName, data.PolledDate, data.POSJobCode, data.PayRate)
                Else
                    TimePunchService.SaveFromPos(data.EntityId, data.ClerkId, data.ClerkName, data.AttendanceType, data.PolledDate, data.POSJobCode,
                                             data.POSRoleId, data.PayRate)
                End If
                result = True
            Catch ex As Exception
                MxLogger.LogError(MxLogger.LogCategory.Polling, MxLogger.EventId.LabourGeneral, 0, "Labour", Nothing, "Exception occurred processing time punch. Exception: {0}",
                                  ex.ToString)
                result = False
            End Try
        Else
            ' Any version other than TimePunches goes through attendance processing, which decides
            ' the result.
            result = RENVATECAttendance.ProcessAttendanceData(data.PosTypeId, data.TransactionId, data.EntityId, data.AttendanceType, data.ClerkId, data.ClerkName,
                                                 data.PolledDate, data.PayRate, data.POSJobCode, data.ExternalReference, data.PunchAction, data.PunchHours, data)
        End If

        Return result

    End Function

    Public Function ProcessDataInventorySales(ByVal Data As MxPolledData_Inventory_Message) As Boolean
        'takes the polled POS txn and processes it
        Dim result As Boolean

        result = POSProcessing.GetFromInventorySalesQueue(Data)

        Return result

    End Function

    ''' <summary>
    ''' Keeps the text from "private$\" onward, lower-cased:
    ''' "FormatName:DIRECT=OS:Server1\Private$\Sales" gives "private$\sales"; a path without that
    ''' marker comes back unchanged, case included.
    ''' </summary>
    Private Function QueueNameOnly(ByVal queuePath As String) As String
        Dim returnValue As String
        Dim items() As String = queuePath.ToLower.Split(New String() {"private$\"}, StringSplitOptions.None)
        If items.Length < 2 Then
            returnValue = queuePath
        Else
            returnValue = "private$\" & items(1)
        End If
        Return returnValue
    End Function

#Region "Database Load & Add"
    Public Function WriteToDatabase() As Boolean
        Dim result As Boolean = True
        ' Stores the returned id in NameId, which UpdateDatabase and DeleteFromDatabase use;
        ' RunAsync and AutoMode are stored as 1 or 0.
        NameId = TaskService.AddPolling(Name, Description, QueueNameOnly(Me._queueName), CInt(QueueTimeout), CInt(IIf(RunAsync, 1, 0)),
                                  CInt(IIf(AutoMode, 1, 0)), LogDebugLevel, InstanceNo)
        If NameId <= 0 Then
            result = False
            Log(LogLevels.LogBasic, "Error: Failed to add polling task to the database")
        End If
        Return result
    End Function
#End Region

#Region "Database Update"
    Public Function UpdateDatabase() As Boolean
        Dim result As Boolean = True
        ' Updates the row identified by NameId, so WriteToDatabase must have set it; a result of 0
        ' or less is logged as a failure.
        If TaskService.UpdatePolling(NameId, Name, Description, QueueNameOnly(Me._queueName), CInt(QueueTimeout),
                 CInt(IIf(RunAsync, 1, 0)), CInt(IIf(AutoMode, 1, 0)), LogDebugLevel) <= 0 Then
            result = False
            Log(LogLevels.LogBasic, "Error: Failed to update polling task in the database")
        End If
        Return result
    End Function
#End Region

#Region "Database Delete"
    Public Function DeleteFromDatabase() As Boolean
        Dim result As Boolean = True
        ' Deletes by NameId and Name; a result of 0 or less is logged and returns False.
        If TaskService.DeletePolling(NameId, Name) <= 0 Then
            result = False
            Log(LogLevels.LogBasic, "Error: Failed to delete polling task from the database")
        End If
        Return result
    End Function
#End Region
End Class
