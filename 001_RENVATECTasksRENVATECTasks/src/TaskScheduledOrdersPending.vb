Imports RENVATEC.Utilities
Imports Brinofen.Services
Imports System.Text
Imports Brinofen.BusinessObjects
Imports Brinofen.Common.Data
Imports RENVATEC.Generic

''' -----------------------------------------------------------------------------
''' <summary>
''' Scheduled orders pending check task class.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class TaskScheduledOrdersPending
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
    Public Sub New(ByVal Name As String,
                   ByVal LogPath As String,
                   ByVal LockFilePath As String,
                   ByVal LockTask As Boolean)

        MyBase.New(Name, LogPath, LockFilePath, LockTask)

    End Sub

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Process the task.  This runs through all entities checking if scheudled orders
    ''' have been processed yet for today or in the future.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub ProcessTask()
        Try
            ' A task that could not be marked running is left in Err by the Finally block.
            If Not SetTaskRunning() Then Exit Sub

            CreateAndSendNotifications()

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

        ' These settings use their own configuration keys, separate from those of
        ' TaskScheduledOrders, so the two tasks are logged and started independently.
        LogEnabled = ServerManagerConfiguration.LogScheduledOrdersPending
        AutoMode = ServerManagerConfiguration.AutoStartScheduledOrdersPending

    End Sub

    ''' <summary>
    ''' Warns each store about scheduled orders for the notify date that are still NotPlaced
    ''' once the store's time reaches the adjusted close time. Nothing is flagged after sending,
    ''' so the same order is reported again on every run until its status changes.
    ''' </summary>
    Private Sub CreateAndSendNotifications()
        'get config for number of minutes after closing time before we chack if an automatic order has
        'been placed, then negate the number of minutes (eg -30 mins) 
        Dim scheduledOrdersPendingThresholdMinutes As Integer

        'get the threshold minutes config item and negate it to make use easier in calculations
        scheduledOrdersPendingThresholdMinutes = ServerManagerConfiguration.ScheduledOrdersPendingThresholdMinutes * -1

        ' The default of 0 checks today's orders. A value of 2 checks orders scheduled for the
        ' day after tomorrow.
        Dim daysInAdvanceToNotify As Long = CustomisationService.GetCustomisation(MxCustomisation.CustomisationFunction.PendingOrderNotificationAdvance, 0, Nothing)

        'the date we actually need to notify the venue on
        Dim notifyDate = Date.Now.Date.AddDays(daysInAdvanceToNotify)

        Dim schedOrders As ScheduledOrderTrackerList

        schedOrders = OrderService.GetScheduledOrdersForDay(notifyDate).SortedList

        'Now run through the order entities checking for pending orders
        For Each order As ScheduledOrderTracker In schedOrders

            ' Only NotPlaced orders are checked. Placed and NotRequired orders are skipped
            ' without looking up trading times.
            If order.Status = ScheduledOrderTracker.ScheduledOrderTrackingStatus.NotPlaced Then

                ' This is the store's own local time, and it is what the trading close time is
                ' compared against.
                Dim entityTime As Date = EntityService.GetLocalEntityTime(order.EntityID)

                'If the entity has no trading times for the give day we use the end of that days date as a default
                Dim closeTime As Date = MxDataUtility.TryGetValueFromRow(EntityService.GetEntityTradingTimesByDay(order.EntityID, Date.Now).Tables(0).Rows(0), _
                                                                            "CloseTime", _
                                                                            MxConstants.SQL_MINDATETIME)

                ' A close time at or past midnight is capped at midnight, so with a threshold
                ' of 30 the store is notified from 23:30.
                Dim endOfDay As DateTime = Date.Now.Date.AddDays(1)
                Dim closeTimeWithTheshold As DateTime

                'check if the close time falls at or after the end of the day
                If closeTime >= endOfDay Then

                    'close time is at or after end of day so apply the threshold to the end of day
                    closeTimeWithTheshold = endOfDay.AddMinutes(scheduledOrdersPendingThresholdMinutes)
                Else
                    ' The threshold was negated above, so it moves the trigger earlier. With a
                    ' setting of 30 and a close at 22:00, the store is notified once its local
                    ' time reaches 21:30.
                    closeTimeWithTheshold = closeTime.AddMinutes(scheduledOrdersPendingThresholdMinutes)
                End If

                'Add the threshold minutes to check if the entity time 15 min (eg) after closing
                'ascheduled order should have been placed
                If entityTime >= closeTimeWithTheshold Then

                    SendNotification(notifyDate, order)

                End If
            End If
        Next
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create and send the report auto notification.
    ''' </summary>
    ''' <param name="dayToCheck">The day to check orders for.</param>
    ''' <param name="order">The order from tracker view to be notified about.</param>
    ''' -----------------------------------------------------------------------------
    Private Sub SendNotification(ByVal dayToCheck As Date,
                                 ByVal order As ScheduledOrderTracker)

        Dim vendor As Vendor = VendorService.GetVendorByVendorID(order.VendorID)
        Dim entity As Entity = EntityService.GetEntityByEntityID((order.EntityID))

        Dim sb As New StringBuilder

        ' The placeholders are not in argument order: {1} is the order class, {0} the vendor
        ' and {2} the date. The subject is also written as the first line of the body.
        Dim notifSubject As String = String.Format("Scheduled {1} Order for vendor {0} on {2:dd MMM yyyy} still to be placed", vendor.VendorName, ReferenceDataService.GetOrderClassText(order.OrderClassID), dayToCheck)
        sb.AppendLine(notifSubject)
        sb.AppendLine()
        sb.AppendFormat("An order for {0} is due to be placed today and has not yet been processed.", vendor.VendorName)
        sb.AppendLine()
        sb.AppendLine()
        sb.AppendFormat("Please either complete and authorise the order or mark it as 'Not Required'.")
        sb.AppendLine()

        ' Sent by notice type to the order's store only, not to the vendor.
        AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.ScheduledOrdersReport,
                                                                    notifSubject,
                                                                    sb.ToString(),
                                                                    Long.MinValue,
                                                                    entity.EntityID)
    End Sub
End Class
