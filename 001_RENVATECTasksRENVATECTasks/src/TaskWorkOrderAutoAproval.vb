Imports Brinofen.BusinessObjects.AssetManagement
Imports Brinofen.BusinessObjects.AutoNotification

''' <summary>
''' Passes the automatic approval period to the service, which closes overdue work orders. No
''' e-mail is sent from here.
''' </summary>
Public Class TaskWorkOrderAutoAproval
    Inherits Task

    Private _options As Mx.BusinessObjects.WorkOrderTaskOptions

    Public Sub New(ByVal options As Mx.BusinessObjects.WorkOrderTaskOptions)
        MyBase.New()
        _options = options
    End Sub

    Public Sub New(ByVal Name As String, ByVal options As Mx.BusinessObjects.WorkOrderTaskOptions)
        MyBase.New(Name)
        _options = options
    End Sub

    Public Overrides Sub ProcessTask()

        Try
            ' On this early exit the Finally leaves the task in Err. Any exception from the
            ' close call propagates after it.
            If Not SetTaskRunning() Then Exit Sub

            SetStatusMsg("Processing Automatic Approvals")
            Mx.Services.AssetManagement.AssetWorkOrderService.AutoCloseWorkOrders(_options.AutomaticApprovalPeriod)
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

End Class
