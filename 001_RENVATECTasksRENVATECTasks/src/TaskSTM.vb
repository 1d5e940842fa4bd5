' Runs STM processing as a Task and keeps a matching record through TaskService. The full
' constructor stores the STM settings, starts logging and can register the task, saving the
' returned id in taskId. ProcessTask builds one STM from those settings and calls its Process
' method once a second until the task is cancelled. WriteToDatabase sets NameId, which
' UpdateDatabase and DeleteFromDatabase then send to TaskService.
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.MxLogger
Imports RENVATEC.POS
Imports RENVATEC.Provider
Imports Brinofen.Common
Imports Brinofen.Configuration
Imports Brinofen.Services
Imports Brinofen.BusinessObjects
Public Class TaskSTM
    Inherits Task

#Region "Public Members"
    Public dataDirectory As String 'Data files directory
    Public messageQueueNumber As Integer ' Message Queue Number
    Public maxInstances As Byte
    Public thisInstance As Byte

    ''' <summary>
    ''' Stays 0 unless the constructor writes to the database. In that case it holds the result of
    ''' WriteToDatabase, which is zero or negative when adding fails.
    ''' </summary>
    Public taskId As Integer = 0

#End Region
#Region "Constructors "

    Sub New()
        MyBase.new()
    End Sub

    Sub New(ByVal Name As String)
        MyBase.new(Name)
    End Sub

    Sub New(ByVal name As String, ByVal logPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean, ByVal description As String, ByVal dataDirectory As String,
            ByVal runAsync As Boolean, ByVal autoStart As Boolean, ByVal logLevel As Integer,
            ByVal maxInstances As Byte, ByVal thisInstance As Byte, Optional ByVal messageQueueNumber As Integer = 1, Optional ByVal logEnabled As Boolean = True, Optional ByVal addToDatabase As Boolean = True)
        ' Only the name, log path, lock file path and lock flag go to the base constructor. The
        ' other settings are assigned here afterwards.
        MyBase.new(name, logPath, lockFilePath, lockTask)

        Me.Description = description
        Me.dataDirectory = dataDirectory
        Me.messageQueueNumber = messageQueueNumber
        Me.maxInstances = maxInstances
        Me.thisInstance = thisInstance

        Me.RunAsync = runAsync
        AutoMode = autoStart

        ' Set log level and Start logging.
        LogDebugLevel = logLevel
        Me.LogEnabled = logEnabled
        ' Logging starts only after the level and enabled flag are set, and before
        ' WriteToDatabase, which can log a failure.
        LogStart()

        'write to the database
        If addToDatabase Then
            taskId = WriteToDatabase()
        End If

    End Sub


#End Region

#Region "RENVATEC Task"

    Public Overrides Sub ProcessTask()

        Try
            ' A task that did not start is left in Err by the Finally.
            If Not SetTaskRunning() Then Exit Sub

            ' Initialise STM 
            Dim stmProcessor As New STM(messageQueueNumber, dataDirectory, maxInstances, thisInstance, Me)

            MxLogger.LogMessage(LogCategory.Logic, EventId.Log, LogPriority.Low, TraceEventType.Information, "STM : New", Nothing, "Initialisation. Data File Path:[{0}] Message Queue Number:[{1}]", dataDirectory, messageQueueNumber)

            ' Do all the processing
            While Not Cancelled

                ' =========================================
                ' Do the processing
                stmProcessor.Process()
                ' Cancelled is checked only between passes. A cancel therefore takes effect after
                ' the current Process call and a pause of up to one second.
                System.Threading.Thread.Sleep(1000)
                ' =========================================
            End While

        Finally
            ' Runs on every exit of a started task, including an exception from Process, which
            ' then propagates.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub
#End Region

    Public Function WriteToDatabase() As Integer
        ' IIf turns each Boolean flag into 1 or 0 for storage. The returned id is kept in NameId.
        NameId = TaskService.AddSTM(Name, Description, dataDirectory, messageQueueNumber, LogDebugLevel, IIf(LogEnabled, 1, 0), IIf(RunAsync, 1, 0), IIf(AutoMode, 1, 0), maxInstances, thisInstance)

        ' A result of zero or below counts as failure but is still returned to the caller.
        If NameId <= 0 Then
            Log(0, "Error: Failed to add STM task to the database")
        End If
        Return NameId
    End Function


    Public Function UpdateDatabase() As Boolean
        Dim ok As Boolean = True
        ' Uses the same rule as adding: a result of zero or below means failure and gives False.
        If TaskService.UpdateSTM(NameId, Name, Description, dataDirectory, messageQueueNumber, LogDebugLevel, IIf(LogEnabled, 1, 0), IIf(RunAsync, 1, 0), IIf(AutoMode, 1, 0), maxInstances, thisInstance) <= 0 Then
            ok = False
            Log(0, "Error: Failed to update STM task in the database")
        End If
        Return ok
    End Function

    Public Function DeleteFromDatabase() As Boolean
        Dim ok As Boolean = True
        If TaskService.DeleteSTM(NameId, Name) <= 0 Then
            ok = False
            Log(0, "Error: Failed to delete STM task in the database")
        End If
        Return ok
    End Function
End Class
