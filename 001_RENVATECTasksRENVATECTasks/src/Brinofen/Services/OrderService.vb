Imports System.Data.SqlClient
Imports RENVATEC.Generic
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>Scheduled orders (action type 1) and deliveries (type 2) of the stores.</summary>
    Public Class OrderService
        ''' <summary>Each store's scheduled orders of the day, with how far each has got.</summary>
        Public Shared Function GetScheduledOrdersForDay(ByVal day As Date) As ScheduledOrderTrackerList
            Dim trackers As New ScheduledOrderTrackerList
            ' Passing the same day as both ends limits ListOrders to instances dated that one day.
            For Each instance In ListOrders(day, day)
                ' VendorID and OrderClassID come from the action item and are 0 when the row held
                ' NULL. The whole instance is kept, so its order ids and notification flags go
                ' along with the tracker.
                trackers.Add(New ScheduledOrderTracker With {.VendorID = instance.ActionItem.VendorID, .OrderClassID = instance.ActionItem.OrderClassID,
                                                             .EntityID = instance.EntityID, .OrderItemInstance = instance})
            Next
            Return trackers
        End Function

        ''' <summary>
        ''' The orders of the days fromDate to toDate neither placed nor marked not required whose
        ''' cutoff passed more than lateMinutes ago.
        ''' </summary>
        Public Shared Function GetOverdueScheduledOrdersForDay(ByVal fromDate As Date, ByVal toDate As Date, ByVal lateMinutes As Integer) As ActionItemInstanceList
            Dim overdue As New ActionItemInstanceList
            ' An instance is overdue when it is required, has no supply order (the Long.MinValue
            ' that ListOrders stores for NULL), and its cutoff plus lateMinutes has passed. The
            ' cutoff counts from midnight of ActionItemDate, because the time part is dropped. For
            ' example, with OrderCutoffMinutes 600 and lateMinutes 30, it becomes overdue after
            ' 10:30 local time on that date.
            overdue.AddRange(ListOrders(fromDate, toDate).Where(Function(i) Not i.NotRequired AndAlso i.TransactionSupplyOrderID = Long.MinValue AndAlso
                i.ActionItemDate.Date.AddMinutes(i.ActionItem.OrderCutoffMinutes + lateMinutes) < Date.Now))
            Return overdue
        End Function

        ''' <summary>The deliveries of supply orders due on the day.</summary>
        Public Shared Function GetScheduledDeliveriesForDay(ByVal day As Date) As ActionItemInstanceList
            Dim list As New ActionItemInstanceList
            ' Only the item id is filled into ActionItem here, unlike ListOrders.
            ' TransactionSupplyOrderID is read with CLng, so each delivery row must carry one.
            For Each row As DataRow In ServicesDb.Query("qryRENVATECOrder_ListScheduledDeliveries", Nothing, "@Day", day).Rows
                list.Add(New ActionItemInstance With {.ActionItemInstanceID = CLng(row("ActionItemInstanceID")), .ActionItemID = CLng(row("ActionItemID")),
                    .ActionItemDate = CDate(row("ActionItemDate")), .EntityID = CLng(row("EntityID")), .Title = row("Title").ToString(),
                    .TransactionSupplyOrderID = CLng(row("TransactionSupplyOrderID")), .ActionItem = New ActionItem With {.ActionItemID = CLng(row("ActionItemID"))}})
            Next
            Return list
        End Function

        ''' <summary>Deletes the saved instances dated fromDate to toDate; 0 for the item, store or type means any.</summary>
        Public Shared Function DeleteActionItem(ByVal actionItemID As Long, ByVal entityID As Long, ByVal actionTypeID As Integer, ByVal fromDate As Date,
                                                ByVal toDate As Date, ByVal transaction As SqlTransaction) As Integer
            ' The count is read from the first column of the first row, so the procedure must
            ' return a row. Passing a transaction runs the delete inside the caller's transaction;
            ' passing Nothing runs it on a connection of its own.
            Return CInt(ServicesDb.Query("qryRENVATECActionItemInstance_Delete", transaction, "@ActionItemID", actionItemID, "@EntityID", entityID,
                                      "@ActionTypeID", actionTypeID, "@FromDate", fromDate, "@ToDate", toDate).Rows(0)(0))
        End Function

        ''' <summary>
        ''' Both order queries share this reader. For each row it builds the action item first, then
        ''' the instance that points at it.
        ''' </summary>
        Private Shared Function ListOrders(ByVal fromDate As Date, ByVal toDate As Date) As ActionItemInstanceList
            Dim list As New ActionItemInstanceList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECOrder_ListScheduledOrders", Nothing, "@FromDate", fromDate, "@ToDate", toDate).Rows
                ' NULL VendorID, OrderClassID and DerivedActionItemID become 0. OrderCutoffMinutes
                ' and DerivedItemOffset are read with CInt and must be present.
                Dim item As New ActionItem With {.ActionItemID = CLng(row("ActionItemID")), .Title = row("Title").ToString(), .EntityID = CLng(row("EntityID")),
                    .VendorID = MxDataUtility.LongValue(row("VendorID"), 0), .OrderClassID = MxDataUtility.IntegerValue(row("OrderClassID"), 0),
                    .OrderCutoffMinutes = CInt(row("OrderCutoffMinutes")), .DerivedItemOffset = CInt(row("DerivedItemOffset")),
                    .DerivedActionItemID = MxDataUtility.LongValue(row("DerivedActionItemID"), 0)}
                ' A NULL sales or supply order id becomes Long.MinValue, the marker for "no order"
                ' that the overdue filter tests. A NULL status becomes Nothing.
                Dim instance As New ActionItemInstance With {.ActionItem = item, .ActionItemID = item.ActionItemID, .Title = item.Title, .EntityID = item.EntityID,
                    .ActionItemInstanceID = CLng(row("ActionItemInstanceID")), .ActionItemDate = CDate(row("ActionItemDate")),
                    .TransactionSalesOrderID = MxDataUtility.LongValue(row("TransactionSalesOrderID"), Long.MinValue),
                    .TransactionSupplyOrderID = MxDataUtility.LongValue(row("TransactionSupplyOrderID"), Long.MinValue),
                    .TransactionSupplyOrderStatus = If(IsDBNull(row("TransactionSupplyOrderStatus")), Nothing, CStr(row("TransactionSupplyOrderStatus"))),
                    .NotRequired = CBool(row("NotRequired")), .EntityNotifiedOverdueOrder = CBool(row("EntityNotifiedOverdueOrder")),
                    .VendorNotifiedPlaced = CBool(row("VendorNotifiedPlaced")), .VendorNotifiedNotPlaced = CBool(row("VendorNotifiedNotPlaced")),
                    .VendorNotifiedNotRequired = CBool(row("VendorNotifiedNotRequired"))}
                ' A derived instance is attached only when the row names one. It takes its item id
                ' from DerivedActionItemID, and shares the parent's store and supply order id.
                If Not IsDBNull(row("DerivedInstanceID")) Then
                    instance.DerivedInstance = New ActionItemInstance With {.ActionItemInstanceID = CLng(row("DerivedInstanceID")), .ActionItemID = item.DerivedActionItemID,
                        .ActionItemDate = CDate(row("DerivedInstanceDate")), .EntityID = item.EntityID, .TransactionSupplyOrderID = instance.TransactionSupplyOrderID}
                End If
                list.Add(instance)
            Next
            Return list
        End Function
    End Class
End Namespace
