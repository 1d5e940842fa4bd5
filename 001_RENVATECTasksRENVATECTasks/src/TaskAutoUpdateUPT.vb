' Computes UPT values for the current UTC date through EntityItemService and inserts them into a
' temporary table. Every constructor sets RunAsync to True, and GetSettings takes the logging and
' auto-start switches from ServerManagerConfiguration.
Imports Brinofen.Services

Public Class TaskAutoUpdateUPT
    Inherits Task

    Public Sub New()
        MyBase.New()
        RunAsync = True
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
        RunAsync = True
    End Sub
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
        RunAsync = True
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Return

            ProcessAutoUpdateUPT()
        Finally
            ' With no Catch, an exception from the insert still reaches this check and then
            ' propagates. Completion is not recorded while Status is Err.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Protected Overrides Sub GetSettings()
        MyBase.LogEnabled = ServerManagerConfiguration.LogAutoUpdateUPT
        MyBase.AutoMode = ServerManagerConfiguration.AutoStartAutoUpdateUPT
    End Sub


    Private Sub ProcessAutoUpdateUPT()
        ' The calculation date is UtcNow.Date, not the local date, so near midnight it can differ
        ' from the server's calendar day. The list is produced first and then handed to the insert
        ' in one call.
        EntityItemService.InsertCalculatedUPTIntoTempTable(EntityItemService.ListCalculatedUPTValues(Date.UtcNow.Date))
    End Sub

End Class
