Imports Brinofen
Imports Brinofen.Common
Imports Brinofen.Configuration
Imports Brinofen.MessageQueuing
Imports Brinofen.MessageQueuing.Queues
Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.BusinessObjects
Imports Brinofen.Services.Labour
Imports RENVATEC.Utilities
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects.BaseSystem.Polling
Imports Brinofen.Services

''' <summary>
''' Works out pay allocation for each labour store. A store is either processed inline here or sent
''' to a message queue when off-price labour analysis is enabled for it.
''' </summary>
Public Class TaskProcessLabour
    Inherits Task

    Private _options As LabourProcessingOptions

    Sub New(ByVal options As LabourProcessingOptions)
        _options = options
    End Sub

    Sub New(ByVal Name As String, ByVal options As LabourProcessingOptions)
        MyBase.New(Name)
        _options = options
    End Sub

    Private ReadOnly Property LabourPayAllocationStatusService() As Services.Interfaces.Labour.ILabourPayAllocationStatusService
        Get
            Return IoC.Resolve(Of Services.Interfaces.Labour.ILabourPayAllocationStatusService)()
        End Get
    End Property

    Public Overrides Sub ProcessTask()
        Try
            ' A task that did not start is left in Err by the Finally block.
            If SetTaskRunning() = False Then
                Exit Sub
            End If

            SetStatusMsg("Starting...")

            Dim notifier As New ProgressNotifier(Of ProcessingProgress)()
            AddHandler notifier.Progressed, AddressOf ShowProgress

            Dim entities As New List(Of SimpleEntity)()
            ' The configured SQL replaces the default store list. It must return an Int64 id in
            ' column 0 and a string in column 1, or GetInt64 or GetString throws.
            If ServerManagerConfiguration.LabourProcessingStoreSelectSql_KeyExists AndAlso Not String.IsNullOrEmpty(ServerManagerConfiguration.LabourProcessingStoreSelectSql) Then
                Using conn As New SqlConnection(MxAppSettings.ConnectionString)
                    conn.Open()
                    Dim cmd As SqlCommand = conn.CreateCommand()
                    cmd.CommandText = ServerManagerConfiguration.LabourProcessingStoreSelectSql
                    Dim dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read
                        entities.Add(New SimpleEntity With {.EntityId = dr.GetInt64(0), .Entity = dr.GetString(1)})
                    End While
                End Using
            Else
                ' By default, use online entities of type 4 that have a "Labour" zone.
                entities = (From x As SimpleEntity In EntityService.ListByOnlineEntityTypeID(EntityType.Store)
                            Where EntityZoneService.GetEntityZone(x.EntityId, "Labour") IsNot Nothing).ToList
            End If

            Dim state As New ProcessingProgress()
            notifier.State = state

            For Each entity In entities
                ' Skip a store whose local time is still before the end of its trading day for the
                ' selected end date: with an end time of 23:00 that day, a local time of 22:15 is
                ' skipped and 23:05, or any time on a later day, is processed.
                If ConfigurationService.GetConfigurationBoolean(ConfigurationEnum.Store_ProcessPayAfterEntityCloses, entity.EntityId) Then
                    Dim dateToProcess As DateTime = DateTime.Now
                    Dim endTimeOfDay As DateTime
                    MxDayService.GetForCalendarDay(entity.EntityId, _options.SelectedEndDate.Date, dateToProcess, endTimeOfDay, Nothing)

                    Dim localTime As DateTime = EntityService.GetLocalEntityTime(entity.EntityId)
                    If localTime < endTimeOfDay Then
                        Continue For
                    End If
                End If

                ' Queued stores do not update progress and do not check for cancellation.
                If ConfigurationService.GetConfigurationBoolean(ConfigurationEnum.Enable_Off_Price_LabourAnalysis, entity.EntityId) Then
                    Send(CInt(entity.EntityId), Messaging.MessagePriority.Normal, Nothing)
                Else
                    notifier.State.CurrentEntityId = entity.EntityId
                    notifier.NotifyProgress()

                    ' A failure for one store is logged and the loop moves on to the next store.
                    Try
                        ProcessLabour(entity.EntityId, notifier)
                    Catch ex As Exception
                        MxLogger.LogErrorToTrace(ex.ToString())
                    End Try

                    notifier.State.LastEntityIdProcessed = entity.EntityId
                    notifier.NotifyProgress()
                    ' Cancel is set by ShowProgress and is only checked after a store has
                    ' finished.
                    If notifier.State.Cancel Then
                        'cancelled, stop processing
                        Exit For
                    End If
                End If
            Next

            ' Set only when the loop ends without an exception, including when it was cancelled.
            LastRunTime = DateTime.Now

        Catch ex As Exception
            Throw
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Status 0 is idle and 1 is in progress. A store is skipped when its status is not 0 or its
    ''' ProcessTime falls on today's date. If processing throws, the status still goes back to 0.
    ''' </summary>
    Private Sub ProcessLabour(entityId As Long, notifier As ProgressNotifier(Of ProcessingProgress))
        Dim ls As LabourPayAllocationStatus = LabourPayAllocationStatusService.GetByEntityId(entityId)

        ' With no saved status, a new record with MinValue always passes the date check.
        If IsNothing(ls) Then
            ls = New LabourPayAllocationStatus() With {
                .EntityId = entityId,
                .PayAllocationStatus = 0,
                .ProcessTime = DateTime.MinValue
            }
        End If

        'Check if the processing is not already running.
        If ls.PayAllocationStatus = 0 Then
            'Check if the processTime is today.
            If ls.ProcessTime.Date <> DateTime.Today.Date Then
                'The processing time is not today so start processing the labour for the entity.
                'Mark it as IN-PROGRESS (1) and save it in the database, Process the Labour and then reset it to NOT-SET (0) in the database.

                ls.PayAllocationStatus = 1
                LabourPayAllocationStatusService.Save(ls)
                'This clear the Nhibernate Session otherwise it gets an error while saving the record to the database that some other instance (server App) of same Nhibernate variable is already managing this same data.
                'This also makes sure that in next loop we get the updated record from the database.
                IoC.Resolve(Of NHibernate.ISession)().Clear()
                Try
                    Brinofen.Services.Labour.AnalysisService.ProcessAllLabourPay(New List(Of Long) From {entityId}, _options, notifier)
                Finally
                    ls.PayAllocationStatus = 0
                    LabourPayAllocationStatusService.Save(ls)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the least loaded of the numbered queues and posts one message for the store.
    ''' testQueueName is passed ByRef and returns the name of the queue used.
    ''' </summary>
    Function Send(ByVal entityId As Integer, Optional ByVal Priority As System.Messaging.MessagePriority = Messaging.MessagePriority.Normal, Optional ByRef testQueueName As String = Nothing) As Boolean

        '////////////////Send to Queue Here
        Dim tempQueue As MxMessageQueue(Of Services.BaseSystem.Queues.MxMessages.LabourProcessEntityMessage)
        If String.IsNullOrEmpty(testQueueName) Then
            tempQueue = New MxMessageQueue(Of Services.BaseSystem.Queues.MxMessages.LabourProcessEntityMessage)(Brinofen.MessageQueuing.Queues.MxQueueType.Bigger, 1)
        Else
            tempQueue = New MxMessageQueue(Of Services.BaseSystem.Queues.MxMessages.LabourProcessEntityMessage)(testQueueName & "-1")
        End If
        Dim baseQueue As String = tempQueue.QueueName
        ' Assumes the name ends in a two-character suffix such as "-1". For example, "LabourQ-1"
        ' becomes "LabourQ", and it may then be sent as "LabourQ-2".
        baseQueue = baseQueue.Remove(baseQueue.Length - 2, 2)

        ' A maximum queue count below 1 is treated as 1.
        tempQueue = New MxMessageQueue(Of Services.BaseSystem.Queues.MxMessages.LabourProcessEntityMessage)(String.Format("{0}-{1}", baseQueue, MessageUtility.GetSmallestQueue(baseQueue, Math.Max(CInt(CustomisationService.GetCustomisation(Brinofen.BusinessObjects.MxCustomisation.CustomisationFunction.MessageQueueMaximumNumberQueues, 0, Nothing)), 1))))
        testQueueName = tempQueue.QueueName
        Dim msgBody As New Services.BaseSystem.Queues.MxMessages.LabourProcessEntityMessage(entityId, 0, 0, _options.SelectedStartDate, _options.SelectedEndDate)

        Return tempQueue.Send(msgBody, Priority, "AutoGenerated")

    End Function

    Private Sub ShowProgress(sender As Object, e As ProcessingProgress)
        Dim msg As String
        msg = String.Format("Current Entity: {0}, Last Entity: {1}, Shifts/Sec: {2:0.0}, Total Processed: {3}", e.CurrentEntityId, e.LastEntityIdProcessed, e.ShiftsPerSecond, e.NumberShiftsProcessed)
        SetStatusMsg(msg)
        ' Copies the task's Cancelled flag into the progress state once, so the "Cancelled" prefix
        ' is only shown the first time.
        If Not e.Cancel AndAlso Cancelled Then
            e.Cancel = Cancelled
            SetStatusMsg("Cancelled - " & msg)
        End If
    End Sub
End Class
