''' <summary>
''' Task that purges forecast data once per run through ForecastService.Purge.
''' </summary>
Public Class TaskForecast
    Inherits Task

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.new(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' only run if we can change from ready -> running
            If SetTaskRunning() = False Then
                Exit Sub
            End If

            ' call MxBLL Forecast purge method
            Brinofen.Services.ForecastService.Purge()

        Finally
            ' A run that could not be set running (its lock not taken) is left in Err, not
            ' recorded as completed.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub
End Class
