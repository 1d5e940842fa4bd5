' Holds the endpoint, credential and output settings for a web-service fetch, stores them as a
' database record through TaskService, and on each run passes them all to
' TaskWebServiceClient.GetAndSaveResponse. The full constructor copies every setting, logs the
' start and, by default, inserts the record, keeping the new id. UpdateDatabase and
' DeleteFromDatabase address the record by NameId, which WriteToDatabase assigns, so they reach
' the intended row only after an insert or after NameId is set some other way.
Imports RENVATEC.Utilities.MxLogger
Imports Brinofen.BusinessObjects
Imports Brinofen.Services

Public Class TaskWebService
    Inherits Task

#Region "Declarations"

    Public maxInstances As Byte
    Public thisInstance As Byte
    ''' <summary>
    ''' Holds the id returned by WriteToDatabase when the full constructor inserts the record, and
    ''' stays 0 when addToDatabase is False.
    ''' </summary>
    Public taskId As Integer = 0
    Public Property Url As String
    Public Property ChildUrl As String
    Public Property AccessToken As String
    Public Property SecretKey As String
    Public Property Region As String
    Public Property UserName As String
    Public Property Password As String
    Public Property WebServiceImplementation As String
    Public Property ZoneId As Integer
    Public Property TargetFolder As String
    Public Property FileName As String

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' <summary>
    ''' Also sets ForecastingNumOfDays and ForecastingOffsetDays, which are not declared in this
    ''' class. The database write follows LogStart, so the start is logged even when the insert
    ''' fails.
    ''' </summary>
    Sub New(ByVal name As String, ByVal description As String, ByVal autoStart As Boolean, ByVal logLevel As Integer, ByVal url As String _
            , ByVal childUrl As String, ByVal accessToken As String, ByVal secretKey As String, ByVal region As String _
            , ByVal userName As String, ByVal password As String, ByVal webServiceImplementation As String, ByVal zoneId As Integer _
            , ByVal targetFolder As String, ByVal fileName As String, ByVal forecastingNumOfDays As Integer, ByVal forecastingOffsetDays As Integer _
            , Optional ByVal logEnabled As Boolean = True, Optional ByVal addToDatabase As Boolean = True)
        MyBase.New(name)
        Me.Description = description
        Me.AutoMode = autoStart
        RunAsync = True 'Always run Automatic tasks async
        LogDebugLevel = logLevel
        Me.LogEnabled = logEnabled
        Me.Url = url
        Me.ChildUrl = childUrl
        Me.AccessToken = accessToken
        Me.SecretKey = secretKey
        Me.Region = region
        Me.UserName = userName
        Me.Password = password
        Me.WebServiceImplementation = webServiceImplementation
        Me.ZoneId = zoneId
        Me.TargetFolder = targetFolder
        Me.FileName = fileName
        Me.ForecastingNumOfDays = forecastingNumOfDays
        Me.ForecastingOffsetDays = forecastingOffsetDays
        LogStart()

        If addToDatabase Then taskId = WriteToDatabase()
    End Sub


#End Region

#Region "Methods"

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Exit Sub

            Dim tws As New TaskWebServiceClient
            ' A new client is created on each run, so no client state carries over between runs.
            tws.GetAndSaveResponse(Url, ChildUrl, AccessToken, SecretKey, Region, UserName, Password, WebServiceImplementation, ZoneId, TargetFolder, FileName, ForecastingNumOfDays, ForecastingOffsetDays)

        Catch ex As Exception
            ' The exception is logged at Information level and not rethrown, and Status is not
            ' changed here, so the Finally still marks the task completed unless it was already
            ' Err.
            LogMessage(LogCategory.Information, EventId.TaskError, LogPriority.Normal, TraceEventType.Information, "Web Service Task Processing Error", Nothing, "{0}", ex)
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

#Region "CRUD Methods"

#Region "Create"

    '''<summary>Writes a new record to the database.</summary>
    Public Function WriteToDatabase() As Integer
        ' Booleans are sent as 1 or 0. The returned id becomes NameId even when it is zero or
        ' negative, and in that case a failure is also logged.
        NameId = TaskService.AddWebService(Name, Description, LogDebugLevel, IIf(LogEnabled, 1, 0), IIf(AutoMode, 1, 0), Url, ChildUrl, AccessToken, SecretKey, Region, UserName, Password, WebServiceImplementation, ZoneId, TargetFolder, FileName, ForecastingNumOfDays, ForecastingOffsetDays)
        If NameId <= 0 Then
            Log(0, "Error: Failed to add Web Service task to the database")
        End If
        Return NameId
    End Function

#End Region

#Region "Update"

    '''<summary>Updates the current record in the database.</summary>
    Public Function UpdateDatabase() As Boolean
        Dim success As Boolean = True

        ' Any result of zero or below counts as failure, and the method then logs and returns
        ' False instead of throwing.
        If TaskService.UpdateWebService(NameId, Name, Description, LogDebugLevel, IIf(LogEnabled, 1, 0), IIf(AutoMode, 1, 0), Url, ChildUrl, AccessToken, SecretKey, Region, UserName, Password, WebServiceImplementation, ZoneId, TargetFolder, FileName, ForecastingNumOfDays, ForecastingOffsetDays) <= 0 Then
            success = False
            Log(0, "Error: Failed to update Web Service task in the database")
        End If

        Return success
    End Function

#End Region

#Region "Delete"

    '''<summary>Deletes an existing record in the database.</summary>
    Public Function DeleteFromDatabase() As Boolean
        Dim success As Boolean = True

        ' The record is matched on NameId and Name, and a result of zero or below is logged and
        ' reported as False.
        If TaskService.DeleteWebService(NameId, Name) <= 0 Then
            success = False
            Log(0, "Error: Failed to delete Web Service task in the database")
        End If

        Return success
    End Function

#End Region

#End Region


#End Region
End Class
