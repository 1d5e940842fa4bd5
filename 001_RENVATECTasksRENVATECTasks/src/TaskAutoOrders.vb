''' <summary>
''' Runs as a scheduled task that acts on today's automatic scheduled orders in two phases. First it
''' creates supply orders for scheduled orders whose cutoff has passed, then it auto-receives
''' today's deliveries that are overdue. ProcessTask places the work between SetTaskRunning and
''' SetTaskCompleted, and ProcessScheduledOrders always runs creation before receiving. Cancelled is
''' checked between the phases and after each item in both loops. Each created order emails a PDF
''' purchase order for every supply order listed under its sales order, and both creation and
''' receipt write audit entries. GetSettings reads the logging and auto-start flags from
''' ServerManagerConfiguration.
''' </summary>
Public Class TaskAutoOrders
    Inherits Task

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, _
                   ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' When SetTaskRunning returns False, the Finally block leaves the task in Err.
            If Not SetTaskRunning() Then Exit Sub
            'check for overdue scheduled orders
            ProcessScheduledOrders()
        Finally
            ' There is no Catch here, so an exception from ProcessScheduledOrders still reaches
            ' this line and marks the task completed before the exception propagates.
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    Protected Overrides Sub GetSettings()
        ' Both flags come from the shared server configuration rather than from a per-task record.
        Me.LogEnabled = ServerManagerConfiguration.LogAutoOrders
        Me.AutoMode = ServerManagerConfiguration.AutoStartAutoOrders
    End Sub

#Region " Auto Scheduled Orders "
    Private Sub ProcessScheduledOrders()
        CreateOverdueOrders()
        ' A cancellation during order creation also skips the delivery phase, so no receipts are
        ' posted in that run.
        If Cancelled Then Exit Sub
        ReceiveOverdueDeliveries()
    End Sub

    Private Sub CreateOverdueOrders()
        ' One timestamp is captured so the day lookup and every cutoff comparison use the same
        ' instant.
        Dim currentDateTime As DateTime = DateTime.Now
        For Each order As Mx.BusinessObjects.ScheduledOrderTracker In Mx.Services.OrderService.GetScheduledOrdersForDay(currentDateTime.Date).SortedList
            If order.Status = Mx.BusinessObjects.ScheduledOrderTracker.ScheduledOrderTrackingStatus.NotProcessed Then
                ' The cutoff counts from midnight of the action date, because .Date drops the
                ' time. With OrderCutoffMinutes = 600 the cutoff is 10:00, so a run at 10:05
                ' qualifies. Long.MinValue means no sales order is linked.
                If order.OrderItemInstance.ActionItemDate.Date.AddMinutes(order.OrderItemInstance.ActionItem.OrderCutoffMinutes) < currentDateTime AndAlso order.OrderItemInstance.TransactionSalesOrderID <> Long.MinValue Then
                    ' A sales order whose total quantity is zero is left unprocessed.
                    If Mx.Services.TransactionSalesOrderDetailService.GetTotalOrderQty(order.OrderItemInstance.TransactionSalesOrderID) <> 0 Then
                        CreateSupplyOrder(order.OrderItemInstance)
                    End If
                End If
            End If
            If Me.Cancelled Then Exit For
        Next
    End Sub

    Private Sub CreateSupplyOrder(ByVal orderInstance As Mx.BusinessObjects.ActionItemInstance)
        With orderInstance
            Dim dateDue As DateTime
            ' Without a derived instance, the due date is the full action date and time plus
            ' DerivedItemOffset minutes. With one, the due date is the derived instance's date.
            If .DerivedInstance Is Nothing Then
                dateDue = .ActionItemDate.AddMinutes(.ActionItem.DerivedItemOffset)
            Else
                dateDue = .DerivedInstance.ActionItemDate
            End If

            ' Everything below runs only when CreateSupplyOrders returns True.
            If Mx.Services.TransactionSupplyOrderService.CreateSupplyOrders(.EntityID, .TransactionSalesOrderID, _
                dateDue, "Auto", False) Then

                RENVATEC.Utilities.MxLogger.LogWarningToTrace("ActionItemInstanceUpdate - Calling ActionItemService.UpdateActionItemSupplyOrder from TaskAutoOrders TransactionSalesOrderID: {0} ActionItemInstanceId: {1}", .TransactionSalesOrderID, orderInstance.ActionItemInstanceID)
                Mx.Services.ActionItemService.UpdateActionItemSupplyOrder(orderInstance.TransactionSalesOrderID, orderInstance)

                ' Every supply order returned for the sales order gets its own email, with a PDF
                ' made from its transaction number, and its own audit entry.
                For Each supplyOrder As Mx.BusinessObjects.TransactionSupplyOrder In Mx.Services.TransactionSupplyOrderService.ListBySalesOrderID(.TransactionSalesOrderID)
                    RENVATEC.Generic.RENVATECOrder.cls_RENVATEC_Order.EMailPurchaseOrder(.TransactionSalesOrderID.ToString, supplyOrder.iTransaction_num.ToString(), "Auto System", Mx.Services.SiteIdentityService.GetSiteName(), "Auto System", "0", CreateOnlineOrderReport(supplyOrder.iTransaction_num.ToString()))

                    Mx.Services.AuditService.Audit(New Mx.Services.AuditableItem(Mx.Services.AuditService.GetStandardAuditItem( _
                        Mx.BusinessObjects.AuditItem.AuditCategory.Orders, Mx.BusinessObjects.AuditItem.AuditEvent.EmailPurchaseOrder, "Email Purchase Order", _
                        String.Format("Purchase Order # {0} Emailed By {1} ", supplyOrder.iTransaction_num, "Server Manager"), supplyOrder.EntityID)))

                Next

                ' Creation is audited once per action item instance, after all the emails.
                AuditOrderCreation(orderInstance)
            End If

        End With
    End Sub
    Private Sub AuditOrderCreation(ByVal orderInstance As Mx.BusinessObjects.ActionItemInstance)
        Dim detail As String
        With orderInstance
            ' The audit records the action item date, not the due date computed in
            ' CreateSupplyOrder.
            detail = String.Format("Date Due {0} Store {1} Vendor {2} ", _
                .ActionItemDate, .EntityID, .ActionItem.VendorID)
        End With
        Mx.Services.AuditService.Audit(New Mx.Services.AuditableItem(Mx.Services.AuditService.GetStandardAuditItem( _
            Mx.BusinessObjects.AuditItem.AuditCategory.Orders, Mx.BusinessObjects.AuditItem.AuditEvent.AutomaticOrderCreation, "Automatic creation of overdue scheduled order", detail, orderInstance.EntityID)))
    End Sub

    Private Sub ReceiveOverdueDeliveries()
        Dim currentDateTime As DateTime = DateTime.Now
        Dim list As Mx.BusinessObjects.ActionItemInstanceList = _
            Mx.Services.OrderService.GetScheduledDeliveriesForDay(currentDateTime.Date)
        For Each delivery As Mx.BusinessObjects.ActionItemInstance In list
            Dim order As Mx.BusinessObjects.TransactionSupplyOrder = Mx.Services.TransactionSupplyOrderService.GetSupplyOrder(delivery.TransactionSupplyOrderID)

            ' Three conditions must all hold: the delivery is overdue, allowing the order's
            ' ExtendScheduleReceiveDateByHour, the status text is exactly "Open", and
            ' DistributionAuthorised equals 1.
            If delivery.DeliveryIsOverdue(currentDateTime, order.ExtendScheduleReceiveDateByHour) AndAlso order.sStatus = "Open" AndAlso order.DistributionAuthorised = 1 Then
                ' Vendors marked receive-with-shipping-notice-only are received only once
                ' DistributionGoodsDispatched is nonzero. Other vendors are received regardless of
                ' that flag.
                If Not Mx.Services.TransactionSupplyOrderService.IsReceiveWithShippingNoticeOnlyVendor(order.sVendor_cd) OrElse order.DistributionGoodsDispatched <> 0 Then

                    Dim revenueCenter As String = String.Empty
                    ' With no reference on the order, the revenue center becomes "Auto " plus the
                    ' transaction number, for example "Auto 1234".
                    If String.IsNullOrEmpty(order.sYourReference) Then
                        revenueCenter = String.Format("Auto {0}", order.iTransaction_num)
                    Else
                        revenueCenter = order.sYourReference
                    End If
                    ' The receipt is dated with the timestamp captured at the start of this phase.
                    Mx.Services.InventoryProcessing.EnterpriseReceiveSupplyOrder(order.iTransaction_num, currentDateTime, "Auto", revenueCenter, True)
                    AuditAutoReceive(order)
                End If
            End If

            If Me.Cancelled Then Exit For
        Next

    End Sub

    Private Sub AuditAutoReceive(ByVal order As Mx.BusinessObjects.TransactionSupplyOrder)
        Dim detail As String
        With order
            detail = String.Format("Supply Order {0} Store {1} Vendor {2} ", _
                .iTransaction_num, .EntityID, .sVendor_nm)
        End With
        Mx.Services.AuditService.Audit(New Mx.Services.AuditableItem(Mx.Services.AuditService.GetStandardAuditItem( _
            Mx.BusinessObjects.AuditItem.AuditCategory.Orders, Mx.BusinessObjects.AuditItem.AuditEvent.AutomaticReceiveOrder, "Automatic receive of overdue scheduled delivery", detail, order.EntityID)))
    End Sub
#End Region

#Region " Online Orders "
    Private Function CreateOnlineOrderReport(ByVal supplyOrderId As String) As String
        ' The report is built for one supply order and rendered as PDF. The returned string is
        ' passed as the last argument of EMailPurchaseOrder.
        Dim report As Mx.Reporting.IMxReport = Mx.Reporting.ReportFactory.CreateReport("/Service/Reports/MxReportSupplyOnlineOrderRS", "", False)
        report.ParameterSet(Mx.Reporting.ReportParameter.ParameterType.TransactionSupplyOrderID).Value = supplyOrderId
        Return Mx.Reporting.ReportUtility.ProduceReport(report, "PDF")
    End Function
#End Region

End Class
