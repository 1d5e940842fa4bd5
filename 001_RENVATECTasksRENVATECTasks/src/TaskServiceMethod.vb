' Wraps a named service method as a schedulable task. The full constructor copies its
' configuration into properties, logs the start and, by default, persists the definition through
' TaskService, keeping the returned id. ProcessTask optionally logs on as the configured method
' user, then looks up the service method by name and runs it with this task instance.
' WriteToDatabase, UpdateDatabase and DeleteFromDatabase mirror the same property set to
' TaskService, all keyed on NameId. Update and delete therefore depend on NameId having been set,
' normally by WriteToDatabase.
Imports Brinofen.BusinessObjects
Imports Brinofen.Services
Imports RENVATEC.Utilities

' **********************************************************************************
' ** Class used to manage an instance of a Service Method Task.
' **********************************************************************************
Public Class TaskServiceMethod
    Inherits Task

    ' Attributes used to record how many instances of this task are running
    Public maxInstances As Byte

    ''' <summary>
    ''' Public and unvalidated; nothing in this class reads or bounds it.
    ''' </summary>
    Public thisInstance As Byte
    ''' <summary>
    ''' Stays 0 unless the full constructor runs with addToDatabase True. It then holds the same
    ''' value WriteToDatabase returned, which is zero or less on failure.
    ''' </summary>
    Public taskId As Integer = 0

    ' Attributes used to define a service method task
    Private _serviceMethod As String

    ''' <summary>
    ''' Plain backing fields. The setters apply no validation, so any value assigned is persisted as
    ''' is.
    ''' </summary>
    Private _EventDrivenTask As Boolean
    Private _DelaySeconds As Integer
    Private _RetriesCount As Integer
    Private _RetryIntervalSeconds As Integer
    Private _QueueNumber As Integer
    Private _EventList As String
    Private _ZoneList As String

    ''' <summary>
    ''' The name that ProcessTask passes to GetServiceMethod to find the code to run.
    ''' </summary>
    Public Property ServiceMethod() As String
        Get
            Return _serviceMethod
        End Get
        Set(ByVal Value As String)
            _serviceMethod = Value
        End Set
    End Property
    Public Property EventDrivenTask() As Boolean
        Get
            Return _EventDrivenTask
        End Get
        Set(ByVal Value As Boolean)
            _EventDrivenTask = Value
        End Set
    End Property
    ''' <summary>
    ''' DelaySeconds, RetriesCount and RetryIntervalSeconds are only stored and persisted here. This
    ''' class does not apply them when running.
    ''' </summary>
    Public Property DelaySeconds() As Integer
        Get
            Return _DelaySeconds
        End Get
        Set(ByVal Value As Integer)
            _DelaySeconds = Value
        End Set
    End Property
    Public Property RetriesCount() As Integer
        Get
            Return _RetriesCount
        End Get
        Set(ByVal Value As Integer)
            _RetriesCount = Value
        End Set
    End Property
    Public Property RetryIntervalSeconds() As Integer
        Get
            Return _RetryIntervalSeconds
        End Get
        Set(ByVal Value As Integer)
            _RetryIntervalSeconds = Value
        End Set
    End Property
    Public Property QueueNumber() As Integer
        Get
            Return _QueueNumber
        End Get
        Set(ByVal Value As Integer)
            _QueueNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' The constructor turns Nothing into an empty string, but this setter does not. A later
    ''' assignment of Nothing is written to the database as Nothing.
    ''' </summary>
    Public Property EventList() As String
        Get
            Return _EventList
        End Get
        Set(ByVal Value As String)
            _EventList = Value
        End Set
    End Property
    Public Property ZoneList() As String
        Get
            Return _ZoneList
        End Get
        Set(ByVal Value As String)
            _ZoneList = Value
        End Set
    End Property


#Region " Construtor/Destructor "

    ' ***********************************************************************************************
    ' ** Construction of a Service Method task.
    ' ** To be called if task does not exist in the database.
    ' ***********************************************************************************************
    Public Sub New()
        ' The short constructors leave the service method settings at their defaults and write
        ' nothing to the database, so taskId stays 0.
        MyBase.New()
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal name As String,
                        ByVal description As String,
                        ByVal serviceMethod As String,
                        ByVal autoStart As Boolean,
                        ByVal logLevel As Integer,
                        ByVal eventDrivenTask As Boolean,
                        ByVal delay As Integer,
                        ByVal retries As Integer,
                        ByVal retryInterval As Integer,
                        ByVal queueNumber As Integer,
                        ByVal eventList As String,
                        ByVal zoneList As String,
                        Optional ByVal logEnabled As Boolean = True,
                        Optional ByVal addToDatabase As Boolean = True)

        ' Only the name reaches the base constructor. No log path or lock file is supplied here.
        MyBase.New(name)
        Me.Description = description
        Me.AutoMode = autoStart
        Me.RunAsync = True

        Me.LogDebugLevel = logLevel
        Me.LogEnabled = logEnabled

        Me.ServiceMethod = serviceMethod
        Me.EventDrivenTask = eventDrivenTask
        Me.DelaySeconds = delay
        Me.RetriesCount = retries
        Me.RetryIntervalSeconds = retryInterval
        Me.QueueNumber = queueNumber

        ' Event and zone lists are normalised so the database calls never receive Nothing from
        ' construction.
        Me.EventList = If(eventList Is Nothing, String.Empty, eventList)
        Me.ZoneList = If(zoneList Is Nothing, String.Empty, zoneList)

        ' The start is logged before the database insert, so the log entry exists even if the
        ' insert fails.
        LogStart()

        If addToDatabase Then
            ' Both taskId and NameId end up holding the id returned by AddServiceMethod.
            Me.taskId = WriteToDatabase()
        End If
    End Sub

#End Region

#Region " Public functions "

    ' ***********************************************************************************************
    ' ** Run the configured service method.
    ' ***********************************************************************************************
    Public Overrides Sub ProcessTask()
        Try
            ' A task that did not start is left in Err by the Finally block.
            If Not SetTaskRunning() Then
                Return
            End If
            ' The setting is read for entity 0. A null or empty value skips the logon, so the
            ' method runs under whatever user context is already current.
            Dim methodUser As String = Brinofen.Services.ConfigurationService.GetConfigurationString(ConfigurationEnum.MethodUser, 0)
            If Not String.IsNullOrEmpty(methodUser) Then
                UserService.LogonNonWeb(methodUser)
            End If
            ' The task itself is passed so the running service method can work with this task's
            ' settings and state.
            ServiceMethodTaskService.RunServiceMethod(ServiceMethodTaskService.GetServiceMethod(Me.ServiceMethod), Me)
        Catch ex As Exception
            ' Log the error
            MxLogger.LogMessage(MxLogger.LogCategory.Task, MxLogger.EventId.TaskError, MxLogger.LogPriority.Normal, TraceEventType.Information, "Service Method Task Processing Error", Nothing, "{0}", ex)
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ' *******************************************************************************************************
    ' ** Write Details to Database.
    ' *******************************************************************************************************
    Public Function WriteToDatabase() As Integer
        ' LogEnabled and AutoMode are sent as 1 or 0, while EventDrivenTask goes through as a
        ' Boolean.
        Me.NameId = TaskService.AddServiceMethod(Me.Name,
                                                 Me.Description,
                                                 Me.LogDebugLevel,
                                                 IIf(Me.LogEnabled, 1, 0),
                                                 IIf(Me.AutoMode, 1, 0),
                                                 Me.ServiceMethod,
                                                 Me.EventDrivenTask,
                                                 Me.DelaySeconds,
                                                 Me.RetriesCount,
                                                 Me.RetryIntervalSeconds,
                                                 Me.QueueNumber,
                                                 Me.EventList,
                                                 Me.ZoneList)

        ' Log the addition.
        If Me.NameId <= 0 Then
            ' The failure is logged, but NameId is still returned, so callers can check for a
            ' value of zero or less.
            Log(0, "Error: Failed to add Service Method task to the database")
        End If
        Return Me.NameId
    End Function

    ' *******************************************************************************************************
    ' ** Update Details in Database.
    ' *******************************************************************************************************
    Public Function UpdateDatabase() As Boolean
        ' Success is assumed first. Any result of zero or less from UpdateServiceMethod, for
        ' example 0 when nothing matched NameId, flips the return to False and logs the error.
        UpdateDatabase = True
        If TaskService.UpdateServiceMethod(Me.NameId,
                                           Me.Name,
                                           Me.Description,
                                           Me.LogDebugLevel,
                                           IIf(Me.LogEnabled, 1, 0),
                                           IIf(Me.AutoMode, 1, 0),
                                           Me.ServiceMethod,
                                           Me.EventDrivenTask,
                                           Me.DelaySeconds,
                                           Me.RetriesCount,
                                           Me.RetryIntervalSeconds,
                                           Me.QueueNumber,
                                           Me.EventList,
                                           Me.ZoneList) <= 0 Then
            UpdateDatabase = False
            Log(0, "Error: Failed to update Service Method task in the database")
        End If
    End Function

    ' *******************************************************************************************************
    ' ** Delete Task from the Database.
    ' *******************************************************************************************************
    Public Function DeleteFromDatabase() As Boolean
        ' The same pattern is used here. The delete is identified by both NameId and Name, and a
        ' result of zero or less returns False.
        DeleteFromDatabase = True
        If TaskService.DeleteServiceMethod(Me.NameId, Me.Name) <= 0 Then
            DeleteFromDatabase = False
            Log(0, "Error: Failed to delete Service Method task in the database")
        End If
    End Function

#End Region

End Class
