Imports Brinofen.BusinessObjects
Imports Brinofen.Services
''' <summary>
''' Refreshes the new-item flag on entity items as a scheduled task, using a configured day count.
''' ProcessTask marks the task running, then calls UpdateNewItemFlag, which reads the NewItemDays
''' setting with 0 as the fallback and passes it to the task service.
''' </summary>
Public Class TaskUpdateNewItemFlagForEntityItem
    Inherits Task
#Region " Constructors "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, _
                    ByVal LogPath As String, _
                    ByVal LockFilePath As String, _
                    ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub
#End Region


#Region " Methods "
    Public Overrides Sub ProcessTask()
        Try
            ' Returning here still runs the Finally block, so SetTaskCompleted is called even when
            ' the task never started, unless Status is Err.
            If Not SetTaskRunning() Then Return
            UpdateNewItemFlag()
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reads the day count on every run, so a configuration change applies from the next run.
    ''' </summary>
    Private Sub UpdateNewItemFlag()
        Dim _noOfDays As Integer = ConfigurationService.GetConfigurationInteger(ConfigurationEnum.NewItemDays, 0)
        TaskService.SetNewItemFlagBasedOnNoOfDays(_noOfDays, False)
    End Sub
#End Region

End Class
