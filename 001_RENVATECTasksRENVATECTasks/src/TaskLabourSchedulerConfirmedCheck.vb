' Once running, resolves the labour resource schedule service from the IoC container and asks it
' to notify stores that have no confirmed schedule. Logging and auto-start come from
' ServerManagerConfiguration.
Imports Brinofen.Common
Imports Brinofen.Services.Interfaces.Labour

Public Class TaskLabourSchedulerConfirmedCheck
    Inherits Task

#Region " Constructors/Destructors "

    ''' <summary>
    ''' This is the only constructor, so callers must always supply the name, log path, lock file
    ''' path and lock flag.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

#End Region

#Region "Overridden functions"

    Protected Overrides Sub GetSettings()
        MyBase.LogEnabled = ServerManagerConfiguration.LogLabourSchedulerConfirmedCheck
        MyBase.AutoMode = ServerManagerConfiguration.AutoStartTaskLabourSchedulerConfirmedCheck
    End Sub

#End Region

#Region " Public functions "

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Return
            ' The service is resolved fresh on every run rather than cached in a field.
            IoC.Resolve(Of IResourceScheduleService)().NotifyStoresWithNoConfirmedSchedule()
        Catch ex As Exception
            ' Only the message is logged and the exception is swallowed. The Finally block can
            ' therefore still mark the task completed unless Status is Err.
            Log($"TaskLabourSchedulerConfirmedCheck : error happened, msg: {ex.Message}")
        Finally
            If Status <> TaskStatus.Err Then Me.SetTaskCompleted()
        End Try
    End Sub

#End Region

End Class
