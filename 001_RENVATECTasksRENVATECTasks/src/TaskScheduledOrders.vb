Imports Brinofen.BusinessObjects
Imports Brinofen.Services
Imports RENVATEC.Utilities
Imports System.Text

''' -----------------------------------------------------------------------------
''' <summary>
''' Scheduled orders processing task class.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class TaskScheduledOrders
    Inherits Task

#Region " Constructors "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal Name As String, _
                   ByVal LogPath As String, _
                   ByVal LockFilePath As String, _
                   ByVal LockTask As Boolean)

        MyBase.New(Name, LogPath, LockFilePath, LockTask)

    End Sub

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Process the task.  It sends out notifications to entities who have not 
    ''' placed scheduled orders, and vendors with details on all orders for 
    ''' entities within their domain with completed, skipped and outstanding 
    ''' orders, then purges old scheduled order action items.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Exit Sub

            ProcessScheduledOrders()

        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get task specific settings.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub GetSettings()

        ' These settings use their own configuration keys, separate from those of the
        ' pending-orders task.
        LogEnabled = ServerManagerConfiguration.LogScheduledOrders
        AutoMode = ServerManagerConfiguration.AutoStartScheduledOrders

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Perform the scheduled orders processing.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub ProcessScheduledOrders()

        'retrieve the scheduled orders for the given day and process depending on the status of the order
        CreateAndSendEntityNotifications()

        ' The purge runs after both passes. With a positive age it removes only items older
        ' than at least one day, so today's items reported here are untouched.
        CreateAndSendVendorNotifications()

        'retrieve the config for age on action item for purging of scheduled orders
        Dim maxAgeDays As Long = CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.SchedOrderPurgeOnAgeDays, 0, Nothing)

        ' Nothing for a Long is 0, so a setting of 0 turns the purge off. With 90, items dated
        ' from the start date below up to 90 days before now, time of day included, are
        ' deleted.
        If maxAgeDays <> Nothing Then

            'custom value
            OrderService.DeleteActionItem(Nothing, Nothing, Nothing, Date.Parse("1-jan-1900"), Date.Now.AddDays(maxAgeDays * -1), Nothing)

        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create and send auto notifications to entities which have not placed
    ''' Scheduled orders.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub CreateAndSendEntityNotifications()

        Dim today As Date = Date.Now.Date

        Dim lateEntityOrderCutoffMinutes As Int32 = ConfigurationService.GetConfigurationInteger(ConfigurationEnum.LateEntityOrderRange, 0)
        ' Fetches overdue orders from yesterday to tomorrow. The grouping below needs all
        ' orders of one store to be adjacent, which this store-then-date sort provides.
        Dim scheduledOrders = OrderService.GetOverdueScheduledOrdersForDay(today.AddDays(-1), today.AddDays(1), lateEntityOrderCutoffMinutes).SortedByEntityAndDate

        ' 0 (Nothing for a Long) marks "no store yet", so the first store change sends
        ' nothing.
        Dim prevEntityID As Long = Nothing
        Dim entityOrderCount As Integer = 0
        Dim entityNotificationBody As New StringBuilder

        For Each scheduledOrder As ActionItemInstance In scheduledOrders

            Select Case scheduledOrder.ActionItem.OrderCutoffMinutes
                ' Orders with no cutoff are skipped before the store check. They neither start
                ' a new store group nor appear in any message.
                Case 0

                    Continue For

                Case Else

                    If prevEntityID <> scheduledOrder.EntityID Then

                        If prevEntityID <> Nothing Then

                            SendEntityNotification(prevEntityID, entityNotificationBody, entityOrderCount)

                        End If

                        prevEntityID = scheduledOrder.EntityID
                        ' The header is always written, but the message is only sent if at
                        ' least one order line follows it.
                        entityNotificationBody = New StringBuilder("The following orders have not been placed:")
                        entityNotificationBody.AppendLine()

                        entityOrderCount = 0
                    End If

                    'only if the entity has not already been notified about this order
                    If Not scheduledOrder.EntityNotifiedOverdueOrder Then

                        ' The cutoff shown is the order day's midnight plus
                        ' OrderCutoffMinutes. For example, 570 minutes gives 09:30 on that
                        ' day. Both the date and the time come from argument {3}.
                        entityNotificationBody.AppendFormat("    Order: {0}. Vendor: {1}. Order Class {2}. Scheduled for: {3:dd MMM yyyy} cutoff {3:HH:mm}",
                                                            scheduledOrder.Title, ReferenceDataService.GetVendorName(scheduledOrder.ActionItem.VendorID),
                                                            ReferenceDataService.GetOrderClassText(scheduledOrder.ActionItem.OrderClassID),
                                                            scheduledOrder.ActionItemDate.Date.AddMinutes(scheduledOrder.ActionItem.OrderCutoffMinutes))
                        entityNotificationBody.AppendLine()

                        scheduledOrder.EntityNotifiedOverdueOrder = True
                        ' The flag is saved as each line is added, before the store's message
                        ' is sent. A later run skips this order whatever happens to that send.
                        ActionItemService.SaveInstance(scheduledOrder, Date.MinValue, Nothing)
                        entityOrderCount += 1

                    End If
            End Select
        Next

        ' Flushes the last store. With no orders, prevEntityID is 0 and the count is 0, so
        ' nothing is sent.
        SendEntityNotification(prevEntityID, entityNotificationBody, entityOrderCount)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Send entity notification.
    ''' </summary>
    ''' <param name="entityID">The entity.</param>
    ''' <param name="body">Message body.</param>
    ''' <param name="orderCount">Order count.</param>
    ''' -----------------------------------------------------------------------------
    Private Sub SendEntityNotification(ByVal entityID As Long,
                                       ByVal body As StringBuilder,
                                       ByVal orderCount As Integer)

        ' Nothing for an Integer is 0, so a store whose orders were all notified earlier gets
        ' no message.
        If orderCount <> Nothing Then
            Dim subject As String = String.Format("{0} order(s) have not been placed", orderCount)

            AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.ScheduledOrdersReport,
                                                                     subject,
                                                                     body.ToString(),
                                                                     MxProfile.CurrentOrSystemUser.UserID,
                                                                     entityID)

        End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create and send auto notifications to vendors containing details of all 
    ''' orders for entities within their domain.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub CreateAndSendVendorNotifications()

        Dim today As Date = Date.Now.Date

        'set up some lists for entity ID's and delivery dates
        Dim entitiesPlaced As New List(Of OrderNotificationItem)
        Dim entitiesNotPlaced As New List(Of OrderNotificationItem)
        Dim entitiesNotRequired As New List(Of OrderNotificationItem)
        Dim entitiesWithError As New List(Of OrderNotificationItem)

        ' Both start at 0, so the first order always starts a group, and the send is skipped
        ' because prevVendorID is 0.
        Dim prevVendorID As Long = Nothing
        Dim prevOrderClassID As Integer = Nothing

        'retrieve the scheduled orders for the given day
        Dim schedOrders As ScheduledOrderTrackerList = OrderService.GetScheduledOrdersForDay(today).SortedList

        'retrieve the transaction order status configured as pending, these orders are regarded as pending
        'and not yet placed
        Dim pendingStatuses As String = ConfigurationService.GetConfigurationString(ConfigurationEnum.PendingOrderStatus, 0)

        ' Messages are grouped per vendor and order class, so SortedList must keep orders with
        ' the same vendor and class adjacent. Otherwise a vendor receives several partial
        ' messages. The group switch is inside the Try, so an order that then fails still
        ' belongs to its vendor group.
        For Each scheduledOrder As ScheduledOrderTracker In schedOrders
            Try
                'if first loop assign the current vendor and order class to the previus var
                If prevVendorID <> scheduledOrder.VendorID OrElse prevOrderClassID <> scheduledOrder.OrderClassID Then

                    'If the previous vendor var is not nothing (first time) then send the previous vendors details
                    'before assigning the new current vendor
                    If prevVendorID <> Nothing Then

                        'we have a different vendor
                        'send the prev vendor message
                        SendVendorNotifications(prevVendorID, prevOrderClassID, today, entitiesPlaced, entitiesNotPlaced, entitiesNotRequired, entitiesWithError)

                    End If

                    'set the prev vendor ID and the current vendor ID now that we have just sent
                    'the details for the prevvendor
                    prevVendorID = scheduledOrder.VendorID
                    prevOrderClassID = scheduledOrder.OrderClassID
                End If

                Dim orderItem As ActionItemInstance = scheduledOrder.OrderItemInstance

                Select Case scheduledOrder.Status

                    Case ScheduledOrderTracker.ScheduledOrderTrackingStatus.Placed

                        'Add the entity and delivery date to the list, but only if
                        'the entity hasnt been added yet and hasnt already been notified

                        Dim statusInPendingList As Boolean = False

                        ' The configured string is a comma-separated list. With "Open,Held"
                        ' configured, a status of "Held" counts as pending and "Hel" does not. A
                        ' Nothing status never counts.
                        If Not orderItem.TransactionSupplyOrderStatus Is Nothing Then

                            'retrieve whether the status is in the pending list
                            statusInPendingList = pendingStatuses.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Any(Function(st) st.Trim() = orderItem.TransactionSupplyOrderStatus)
                        End If
                        ' A placed order whose status is still pending is neither listed nor
                        ' flagged, so later runs consider it again until its status leaves the
                        ' pending list.
                        If Not orderItem.VendorNotifiedPlaced AndAlso Not statusInPendingList Then

                            entitiesPlaced.Add(New OrderNotificationItem(scheduledOrder))

                            orderItem.VendorNotifiedPlaced = True
                            ' Each vendor-notified flag is saved as the order is listed,
                            ' before the vendor message is sent.
                            ActionItemService.SaveInstance(orderItem, Date.MinValue, Nothing)

                        End If

                    Case ScheduledOrderTracker.ScheduledOrderTrackingStatus.NotPlaced

                        'Add the entity and delivery date to the list, but only if
                        'the entity hasnt been added yet and hasnt already been notified
                        If Not orderItem.VendorNotifiedNotPlaced Then

                            entitiesNotPlaced.Add(New OrderNotificationItem(scheduledOrder))

                            orderItem.VendorNotifiedNotPlaced = True
                            ActionItemService.SaveInstance(orderItem, Date.MinValue, Nothing)

                        End If

                    Case ScheduledOrderTracker.ScheduledOrderTrackingStatus.NotRequired

                        'Add the entity and delivery date to the list, but only if
                        'the entity hasnt been added yet and hasnt already been notified
                        If Not orderItem.VendorNotifiedNotRequired Then

                            entitiesNotRequired.Add(New OrderNotificationItem(scheduledOrder))

                            orderItem.VendorNotifiedNotRequired = True
                            ActionItemService.SaveInstance(orderItem, Date.MinValue, Nothing)

                        End If

                End Select
            Catch ex As Exception
                'Something went wrong when sending notifications for the order, possibly the order item instance is null because of a coding error
                'just skip this entity

                If scheduledOrder.OrderItemInstance IsNot Nothing Then
                    ' Instance IDs are logged only when the instance exists, because reading
                    ' them from Nothing would throw inside the Catch.
                    MxLogger.LogError(MxLogger.LogCategory.System, "TaskScheduledOrders:CreateAndSendVendorNotifications; Data:VendorID:[{0}] EntityID:[{1}] ActionItemID:[{2}] ActionItemInstanceID:[{3}]  Error Message:[{4}] ", scheduledOrder.VendorID, scheduledOrder.EntityID, scheduledOrder.OrderItemInstance.ActionItemID, scheduledOrder.OrderItemInstance.ActionItemInstanceID, ex.Message)
                Else
                    MxLogger.LogError(MxLogger.LogCategory.System, "TaskScheduledOrders:CreateAndSendVendorNotifications; Data:VendorID:[{0}] EntityID:[{1}] Error Message:Order instance is null;  Error Message:[{2}] ", scheduledOrder.VendorID, scheduledOrder.EntityID, ex.Message)
                End If

                ' The failing order is listed under the current vendor group's errors.
                entitiesWithError.Add(New OrderNotificationItem(scheduledOrder))

            End Try

        Next

        'send the last vendor message
        SendVendorNotifications(prevVendorID, prevOrderClassID, today, entitiesPlaced, entitiesNotPlaced, entitiesNotRequired, entitiesWithError)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Send vendor notifications.
    ''' </summary>
    ''' <param name="vendorID">The vendor.</param>
    ''' <param name="orderClassID">the class of order.</param>
    ''' <param name="dayToCheck">The date for which the scheduled orders are being 
    ''' processed.</param>
    ''' <param name="entitiesPlaced">List of entities which have placed their orders.</param>
    ''' <param name="entitiesNotPlaced">List of entities which have not placed their 
    ''' orders.</param>
    ''' <param name="entitiesNotRequired">List of entities which have indicated that
    ''' the order is not required.</param>
    ''' <param name="entitiesWithError">List of entities where the order instance is 
    ''' null, must have an error, include in the report so the end user can action.</param>
    ''' -----------------------------------------------------------------------------
    Private Sub SendVendorNotifications(ByVal vendorID As Long,
                                        ByVal orderClassID As Integer,
                                        ByVal dayToCheck As Date,
                                        ByVal entitiesPlaced As List(Of OrderNotificationItem),
                                        ByVal entitiesNotPlaced As List(Of OrderNotificationItem),
                                        ByVal entitiesNotRequired As List(Of OrderNotificationItem),
                                        ByVal entitiesWithError As List(Of OrderNotificationItem))

        ' Count = Nothing is Count = 0. An empty group, including the final flush when there
        ' were no orders, returns before the vendor is looked up.
        If entitiesPlaced.Count = Nothing AndAlso entitiesNotPlaced.Count = Nothing AndAlso entitiesNotRequired.Count = Nothing AndAlso entitiesWithError.Count = Nothing Then Return

        Dim vendor As Vendor = VendorService.GetVendorByVendorID(vendorID)

        ' Vendors with notifications turned off get no message, but the caller has already
        ' flagged their orders, so those orders are not reported later.
        If vendor.SendScheduledOrderNotification Then

            Dim body As New StringBuilder
            ' {2} is the site name. The subject is also the first line of the body.
            Dim subject As String = String.Format("Details for vendor {0} for scheduled {1} order for customer {2} on {3:dd MMM yyyy}", vendor.VendorName, ReferenceDataService.GetOrderClassText(orderClassID), SiteIdentityService.GetSiteName(Long.MinValue), dayToCheck)

            body.AppendLine(subject)

            AppendEntities(body, "Stores which have placed orders:", entitiesPlaced, True)
            AppendEntities(body, "Stores which have indicated that they do not need an order:", entitiesNotRequired, True)
            ' Not-placed and error lists are appended without PO references. For errors this
            ' also keeps OrderItemInstance, which may be Nothing there, from being read.
            AppendEntities(body, "Stores which should have placed an order but have not:", entitiesNotPlaced)

            If entitiesWithError.Count > 0 Then
                AppendEntities(body, "There was an error with the following stores. Please contact Administrator:", entitiesWithError)
            End If

            AutoNotificationService.SendScheduledOrdersReportAutoNotificationToVendor(vendorID, subject, body.ToString, Long.MinValue, 0, Nothing)

        End If

        ' The caller owns these lists and reuses them for the next group. Clearing them here,
        ' whether or not a message was sent, is what resets them.
        entitiesPlaced.Clear()
        entitiesNotPlaced.Clear()
        entitiesNotRequired.Clear()
        entitiesWithError.Clear()

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Append entities to the report.
    ''' </summary>
    ''' <param name="message">The report.</param>
    ''' <param name="header">The section header text.</param>
    ''' <param name="orderNotifications">List of order notification items per entity.</param>
    ''' <param name="showPO">Show po references or not.</param>
    ''' -----------------------------------------------------------------------------
    Private Sub AppendEntities(ByVal message As StringBuilder,
                               ByVal header As String,
                               ByVal orderNotifications As List(Of OrderNotificationItem),
                               Optional ByVal showPO As Boolean = False)

        ' An empty list writes no header.
        If orderNotifications.Count = Nothing Then Return

        message.AppendLine(header)

        ' Sorts the caller's list in place using OrderNotificationItem's default ordering.
        orderNotifications.Sort()

        For Each orderItem As OrderNotificationItem In orderNotifications

            ' The line ends with a space so that a following Ref# stays separated.
            message.AppendFormat("      Store: {0} Contact: {1} {2} Phone: {3} Fax: {4} Email: {5} Required: {6:dd/MM/yyyy} ",
                                 orderItem.Entity.Entity,
                                 orderItem.Entity.FirstName,
                                 orderItem.Entity.LastName,
                                 orderItem.Entity.Telephone,
                                 orderItem.Entity.Fax,
                                 orderItem.Entity.Contact_Email,
                                 orderItem.DeliveryDate)

            'Add the po reference connected with this orderitem, if there is one
            If showPO AndAlso orderItem.OrderTracker.OrderItemInstance.TransactionSupplyOrderID <> Long.MinValue Then
                ' Long.MinValue in TransactionSupplyOrderID means no supply order is linked,
                ' so no reference is printed.
                message.AppendFormat("Ref#: {0}", orderItem.OrderTracker.OrderItemInstance.TransactionSupplyOrderID)
            End If

            message.AppendLine()

        Next

    End Sub
End Class
