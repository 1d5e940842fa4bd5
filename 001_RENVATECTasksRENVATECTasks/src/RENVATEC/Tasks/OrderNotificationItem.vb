Imports RENVATEC.Tasks.RENVATECTasks
Imports Brinofen.BusinessObjects
Imports Brinofen.Exceptions
Imports Brinofen.Services
Imports System.Data.SqlClient

Namespace Global.RENVATEC.Tasks
''' <summary>
''' Sorts notifications by store name, then by delivery date, so each store's orders are grouped
''' together in date order.
''' </summary>
Public Class OrderNotificationItem
    Implements IComparable(Of OrderNotificationItem)

#Region "Public Properties"

    Public Property Entity As Entity
    Public Property OrderTracker As ScheduledOrderTracker
    Public ReadOnly Property DeliveryDate As Date
        Get
            Dim result As Date
            Dim scheduledOrder = OrderTracker.OrderItemInstance
            ' Long.MinValue means no supply order is linked. The date is then the action item date
            ' plus the offset in minutes, e.g. 08:00 plus 90 gives 09:30.
            If scheduledOrder.TransactionSupplyOrderID <> Long.MinValue Then
                ' This reads the supply order through the service on every property access,
                ' including each comparison where two stores tie.
                result = TransactionSupplyOrderService.GetSupplyOrder(scheduledOrder.TransactionSupplyOrderID, Nothing).iRequired_dt
            Else
                result = scheduledOrder.ActionItemDate.AddMinutes(scheduledOrder.DerivedItemOffset)
            End If
            Return result
        End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New(orderTracker As ScheduledOrderTracker)
        ' Set the orderTracker property
        _orderTracker = orderTracker

        ' Get the entity object
        _entity = EntityService.GetEntityByEntityID(orderTracker.EntityID)
    End Sub

#End Region

#Region "IComparable(Of OrderNotificationItem) Implementation"

    Public Function CompareTo(other As OrderNotificationItem) As Integer Implements System.IComparable(Of OrderNotificationItem).CompareTo
        ' First we want to sort by Entity
        Dim entityCompare = String.Compare(Me.Entity.Entity, other.Entity.Entity)
        ' String.Compare here is culture-sensitive and case-sensitive, so store names that differ
        ' only in case do not count as the same store.
        If entityCompare = 0 Then
            ' If entityCompare is 0 then the entities are equal so therfore we sort by delivery date 
            Return Date.Compare(Me.DeliveryDate, other.DeliveryDate)
        Else
            ' In all other cases return the entity compare result
            Return entityCompare
        End If
    End Function

#End Region

End Class
End Namespace
