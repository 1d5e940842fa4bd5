' Scheduled task that applies price template settings. Once the base task agrees to run, it reads
' the POS update setting and performs whichever of the store price, POS price and send-to-POS
' steps are enabled, then removes expired price templates. The task is marked completed unless its
' status ended as Err.
Imports RENVATEC.Utilities
Imports ARTS
Imports Brinofen.Services

Public Class TaskProcessPriceTemplates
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

    Public Overrides Sub ProcessTask()
        Try
            If SetTaskRunning() = False Then Exit Sub

            ProcessPriceTemplates()

        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try

    End Sub

    ''' <summary>
    ''' Each step runs only when AutoUpdate and its own flag are both set. With no setting found
    ''' nothing is applied, but expired templates are still removed on every run.
    ''' </summary>
    Private Sub ProcessPriceTemplates()
        Dim pts As Brinofen.BusinessObjects.BaseSystem.Polling.PosUpdateSetting = Brinofen.Services.BaseSystem.Polling.PosUpdateSettingService.GetPosUpdateSetting()
        If pts IsNot Nothing Then
            If pts.AutoUpdate Then
                If pts.AutoUpdateStorePrice Then
                    Sales.PriceTemplateService.SetAllStoresPrice()
                End If
                If pts.AutoUpdatePosPrice Then
                    Sales.PriceTemplateService.SetAllPosPrice()
                End If
                If pts.AutoSendToPos Then
                    Sales.PriceTemplateService.SendAllToPos()
                End If
            End If
        End If

        Sales.PriceTemplateService.RemoveExpiredPriceTemplates()
    End Sub
End Class
