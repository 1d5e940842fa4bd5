' Task that converts service point files across stores, passing its own instance number and the
' instance count to the multi-store conversion. The full constructor configures the task, starts
' logging and, when asked, registers the task in the database. The add, update and delete methods
' keep that registration in step, keyed by NameId.
#Region " Imports "


Imports Brinofen.Common
Imports RENVATEC.Utilities
Imports Brinofen.Services
Imports Brinofen.BusinessObjects
#End Region

Public Class TaskServicePointTLD
    Inherits Task

#Region " Properties "
    Public maxInstances As Byte
    Public thisInstance As Byte
    ''' <summary>
    ''' Holds the NameId returned by WriteToDatabase, and stays 0 when addToDatabase is False.
    ''' </summary>
    Public taskId As Integer = 0
#End Region

#Region " Construct "
#Region " New() "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " New(ByVal Name As String) "
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub
#End Region

#Region " New(ByVal name As String, ByVal logPath As String, ByVal lockFilePath As String, ByVal lockTask As Boolean) "
    Public Sub New(name As String, logPath As String, lockFilePath As String, lockTask As Boolean, description As String, autoStart As Boolean, logLevel As Integer, maxInstances As Byte, thisInstance As Byte, Optional logEnabled As Boolean = True, Optional addToDatabase As Boolean = True)
        MyBase.New(name, logPath, lockFilePath, lockTask)

        Me.Description = description
        Me.maxInstances = maxInstances
        Me.thisInstance = thisInstance
        AutoMode = autoStart
        RunAsync = True
        LogDebugLevel = logLevel
        Me.LogEnabled = logEnabled

        LogStart()

        ' With addToDatabase False the task is not registered, so this constructor never sets
        ' NameId and taskId stays 0.
        If addToDatabase Then
            taskId = WriteToDatabase()
        End If
    End Sub
#End Region
#End Region

#Region " Methods "
#Region " ProcessTask() "
    Public Overrides Sub ProcessTask()
        Try
            If (SetTaskRunning() = False) Then
                Exit Sub
            End If
            Sales.TransactionTLDService.ConvertServicePointFilesMultiStore(Me.thisInstance, Me.maxInstances, Me)
        Catch ex As Exception
            ' Failures are logged as Information and not rethrown, so the Finally block still
            ' decides completion from Status alone.
            MxLogger.LogMessage(MxLogger.LogCategory.Tasks, MxLogger.EventId.TaskProcessing, MxLogger.LogPriority.Low, TraceEventType.Information, "Service Point XML Processing", Nothing, "{0}", ex)
        Finally
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try
    End Sub
#End Region

#Region " WriteToDatabase() "
    Public Function WriteToDatabase() As Integer
        ' IIf turns the two flags into 1 or 0. A result of 0 or below counts as a failure and is
        ' logged, but it is still stored in NameId and returned.
        NameId = TaskService.AddServicePoint(Name, Description, LogDebugLevel, IIf(LogEnabled, 1, 0), IIf(AutoMode, 1, 0), maxInstances, thisInstance)

        If NameId <= 0 Then Log(0, "Error: Failed to add Service Point task to the database")
        Return NameId
    End Function
#End Region

#Region " UpdateDatabase() "
    Public Function UpdateDatabase() As Boolean
        ' Update and delete both treat a service result of 0 or less as a failure, logging it and
        ' returning False, and return True otherwise.
        Dim success As Boolean = True

        If TaskService.UpdateServicePoint(NameId, Name, Description, LogDebugLevel, IIf(LogEnabled, 1, 0), IIf(AutoMode, 1, 0), maxInstances, thisInstance) <= 0 Then
            success = False
            Log(0, "Error: Failed to update Service Point task in the database")
        End If

        Return success
    End Function
#End Region

#Region " DeleteFromDatabase() "
    Public Function DeleteFromDatabase() As Boolean
        Dim success As Boolean = True

        If TaskService.DeleteServicePoint(NameId, Name) <= 0 Then
            success = False
            Log(0, "Error: Failed to delete Service Point task in the database")
        End If

        Return success
    End Function
#End Region
#End Region

End Class
