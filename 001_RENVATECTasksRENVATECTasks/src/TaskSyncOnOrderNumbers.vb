' Refreshes item on-order quantities from supply order details by calling
' ItemQtyService.UpdateFromSupplyOrderDetail. The three constructors only forward to the base
' Task.
Imports Brinofen.Services

Public Class TaskSyncOnOrderNumbers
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

#Region "Public Methods"
    Public Overrides Sub ProcessTask()
        Try
            ' On this early return the Finally block leaves the task in Err. Exceptions
            ' propagate after it.
            If Not SetTaskRunning() Then Return
            SyncOnOrderQty()
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Called inside ProcessTask's Try, so a service exception still reaches the Finally status
    ''' check before propagating. The 0 argument is passed unchanged.
    ''' </summary>
    Private Sub SyncOnOrderQty()
        ItemQtyService.UpdateFromSupplyOrderDetail(0)
    End Sub

#End Region
End Class
