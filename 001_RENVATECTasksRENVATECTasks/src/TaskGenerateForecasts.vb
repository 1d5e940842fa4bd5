#Region "Namespaces"

Imports Mx.ARTS
Imports Brinofen.BusinessObjects
Imports Mx.Generic
Imports Brinofen.Services

#End Region

''' <summary>
''' This Class provides a Task that will go through the Forecast Details,
'''     and generate the forecasts.
''' </summary>
''' <remarks>
''' This Task is a multi-threaded Task. In the HealthPlus eService there will be multiple instances
''' 	of this Thread **So make sure it is Thread safe**.
''' </remarks>
Public Class TaskGenerateForecasts
    Inherits Task
    Implements IAsyncTask

    Dim _taskCount As Int32

#Region "Constructors"
    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    ''' <remarks>This Constructor is needed for Serialisation of the class
    ''' </remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor with Name Specified
    ''' </summary>
    ''' <remarks>This Constructor can be used to set the Name of the Task.
    '''     The Log Path and Lock Path will be set to Default values (misc directory in
    '''     the running folder).
    '''     The task will also have the LockTask flag set to True, so the task is instance
    '''     safe.
    ''' </remarks>
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' <summary>
    ''' Constructor with all required Parameters
    ''' </summary>
    ''' <remarks>This Constructor can be used to override all parameters.</remarks>
    Public Sub New(ByVal Name As String, _
                    ByVal LogPath As String, _
                    ByVal LockFilePath As String, _
                    ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub
#End Region

    ''' <summary>
    ''' This sub is overridden to implement the functionality that will be run when the
    '''     task is fired.
    ''' </summary>
    ''' <remarks>The work is done through SetupTaskData and RunSingleTask.</remarks>
    Public Overrides Sub ProcessTask()
    End Sub

    ''' <summary>
    ''' Loads the settings for this task
    ''' </summary>
    ''' <remarks>This Sub loads the RENVATEC Forecast Settings, and these override the settings
    '''     that were loaded from the config file.
    ''' </remarks>
    Protected Overrides Sub GetSettings()
        Me.LogEnabled = ServerManagerConfiguration.LogForecast
        Me.AutoMode = ServerManagerConfiguration.AutoStartForecast
        ' This count sizes the split in SetupTaskData. GetSettings must run before that split.
        Me._taskCount = ServerManagerConfiguration.ForecastTaskCount
    End Sub

    ''' <summary>
    ''' Generates the adjusted forecasts for the provided entries
    ''' </summary>
    ''' <param name="forecastEntries">The forecast entries to generate</param>
    ''' <remarks>Stops when the task is cancelled.</remarks>
    Private Sub GenerateForecasts(ByVal forecastEntries As ForecastEntryList)
        Dim entry As ForecastEntry
        Dim days As Int32
        Dim startText As String

        For Each entry In forecastEntries
            ' Cancellation is checked only between entries, so an entry already being
            ' generated runs to completion.
            If (Me.Cancelled = True) Then
                Exit For
            End If

            ' The number of days comes from the customisation for each entity, so entries in
            ' one list can forecast different spans.
            days = CInt(CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.DaysToForecast, entry.EntityId, Nothing))

            ' The managed thread id is appended so that interleaved log lines from parallel
            ' workers can be told apart.
            startText = String.Format("Forecast Id: {0}, " & _
                                "Entry Name: {1}, " & _
                                "Rule Name: {2}, " & _
                                "EntityID: {3}, " & _
                                "Days: {4} --- " & _
                                "{5}", _
                                entry.ForecastEntryId, _
                                entry.Name, _
                                entry.ForecastRuleName, _
                                entry.EntityId, _
                                days, _
                                Threading.Thread.CurrentThread.ManagedThreadId)

            Me.Log(MessageImportance.Normal, "Starting " & startText)
            ForecastService.GenerateAdjusted(entry.ForecastEntryId, _
                                             Date.Now, _
                                             days)

            ' Logged only after GenerateAdjusted returns. An exception skips this line and the
            ' rest of this worker's entries.
            Me.Log(MessageImportance.Normal, "Finished " & startText)
        Next
    End Sub


    ''' <summary>
    ''' Splits the data evenly (enough) across the tasks
    ''' </summary>
    ''' <returns>An array of objects containing the data to pass to each instance of
    '''     the task
    ''' </returns>
    ''' <remarks></remarks>
    Public Function SetupTaskData() As Object() Implements IAsyncTask.SetupTaskData
        Dim forecastEnteries As ForecastEntryList = ForecastService.ListEntriesForGeneration()

        ' VB array bounds are the upper index, so this gives exactly _taskCount slots.
        ' ForecastTaskCount must be at least 1: with 0, the Mod below throws
        ' DivideByZeroException as soon as there is an entry.
        Dim taskData(Me._taskCount - 1) As ForecastEntryList
        Dim iLoop As Integer

        'Create a bunch of lists to use as the data for the servers.
        For iLoop = 0 To Me._taskCount - 1
            ' Every slot gets a list, so with fewer entries than tasks the extra workers get
            ' an empty list rather than Nothing.
            taskData(iLoop) = New ForecastEntryList
        Next

        For iLoop = 0 To forecastEnteries.Count - 1
            ' Round-robin split: entry i goes to list i Mod _taskCount. With 7 entries and 3
            ' tasks, the lists hold 3, 2 and 2 entries.
            taskData(iLoop Mod Me._taskCount).Add(forecastEnteries(iLoop))
        Next

        Return taskData
    End Function

    ''' <summary>
    ''' Runs a single instance of the task with the provided data
    ''' </summary>
    ''' <param name="data">A ForecastEntryList that is to be generated</param>
    ''' <remarks></remarks>
    Public Sub RunSingleTask(ByVal data As Object) Implements IAsyncTask.RunSingleTask
        ' Data is expected to be one of the lists returned by SetupTaskData.
        Dim forecastEntries As ForecastEntryList = CType(data, ForecastEntryList)

        Me.GenerateForecasts(forecastEntries)
    End Sub
End Class
