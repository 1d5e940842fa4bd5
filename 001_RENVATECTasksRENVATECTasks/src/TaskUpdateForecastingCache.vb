' Refreshes the forecasting cache for every open store, with one service call per store.
' GetSettings forces AutoMode on. ProcessTask marks the task running and then walks the stores,
' checking Cancelled before each one.
Imports Brinofen.BusinessObjects

Public Class TaskUpdateForecastingCache
    Inherits Task

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub


    Protected Overrides Sub GetSettings()
        Me.AutoMode = True
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Exit Sub
            SetStatusMsg("Starting...")
            CleanUpAndUpdateForecastingCache()
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Private Sub CleanUpAndUpdateForecastingCache()
        Dim stores As SimpleEntityList = Mx.Services.EntityService.GetOpenStores()
        For Each store As SimpleEntity In stores
            ' Cancellation takes effect between stores: a store already being processed finishes,
            ' and the stores after it are skipped.
            If Me.Cancelled Then Return

            Mx.Services.Projections.ForecastingCacheService.CleanUpAndUpdateForecastingCache(store.EntityID)
        Next
    End Sub

End Class
