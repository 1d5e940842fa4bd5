Namespace Global.Brinofen.BusinessObjects
    Partial Public Class ActionItem
        Public Property VendorID As Long
        Public Property OrderClassID As Integer
        ''' <summary>Minutes after the order day's midnight by which the order is to be placed.</summary>
        Public Property OrderCutoffMinutes As Integer
        ''' <summary>Minutes from the order day to its delivery.</summary>
        Public Property DerivedItemOffset As Integer
        ''' <summary>The delivery item of an order item (0: none).</summary>
        Public Property DerivedActionItemID As Long
    End Class

    Partial Public Class ActionItemInstance
        ''' <summary>0 until the instance is saved.</summary>
        Public Property ActionItemInstanceID As Long
        Public Property ActionItemID As Long
        Public Property EntityID As Long
        ''' <summary>Long.MinValue: none.</summary>
        Public Property TransactionSalesOrderID As Long = Long.MinValue
        ''' <summary>Long.MinValue: none.</summary>
        Public Property TransactionSupplyOrderID As Long = Long.MinValue
        Public Property TransactionSupplyOrderStatus As String
        ''' <summary>The delivery of this order, once it is scheduled.</summary>
        Public Property DerivedInstance As ActionItemInstance
        Public Property NotRequired As Boolean
        Public Property EntityNotifiedOverdueOrder As Boolean
        Public Property VendorNotifiedPlaced As Boolean
        Public Property VendorNotifiedNotPlaced As Boolean
        Public Property VendorNotifiedNotRequired As Boolean

        Public ReadOnly Property DerivedItemOffset As Integer
            Get
                Return ActionItem.DerivedItemOffset
            End Get
        End Property

        ''' <summary>A delivery not in by its time plus the hours it may be late.</summary>
        Public Function DeliveryIsOverdue(ByVal now As Date, ByVal extendHours As Integer) As Boolean
            Return ActionItemDate.AddHours(extendHours) < now
        End Function
    End Class

    Partial Public Class ActionItemInstanceList
        Public ReadOnly Property SortedByEntityAndDate As ActionItemInstanceList
            Get
                Dim sorted As New ActionItemInstanceList
                sorted.AddRange(Me.OrderBy(Function(i) i.EntityID).ThenBy(Function(i) i.ActionItemDate))
                Return sorted
            End Get
        End Property
    End Class

    ''' <summary>A store's scheduled order on one day and how far it has got.</summary>
    Public Class ScheduledOrderTracker
        Public Enum ScheduledOrderTrackingStatus
            ''' <summary>Nothing done: no order begun, none placed, not marked not required.</summary>
            NotPlaced
            ''' <summary>A sales order is begun but no supply order made from it.</summary>
            NotProcessed
            Placed
            NotRequired
        End Enum

        Public Property VendorID As Long
        Public Property OrderClassID As Integer
        Public Property EntityID As Long
        Public Property OrderItemInstance As ActionItemInstance

        Public ReadOnly Property Status As ScheduledOrderTrackingStatus
            Get
                If OrderItemInstance.NotRequired Then Return ScheduledOrderTrackingStatus.NotRequired
                If OrderItemInstance.TransactionSupplyOrderID <> Long.MinValue Then Return ScheduledOrderTrackingStatus.Placed
                If OrderItemInstance.TransactionSalesOrderID <> Long.MinValue Then Return ScheduledOrderTrackingStatus.NotProcessed
                Return ScheduledOrderTrackingStatus.NotPlaced
            End Get
        End Property
    End Class

    Public Class ScheduledOrderTrackerList
        Inherits List(Of ScheduledOrderTracker)

        ''' <summary>By vendor, order class and store.</summary>
        Public ReadOnly Property SortedList As ScheduledOrderTrackerList
            Get
                Dim sorted As New ScheduledOrderTrackerList
                sorted.AddRange(Me.OrderBy(Function(t) t.VendorID).ThenBy(Function(t) t.OrderClassID).ThenBy(Function(t) t.EntityID))
                Return sorted
            End Get
        End Property
    End Class

    ''' <summary>A purchase order to one vendor (tbTransactionSupplyOrder).</summary>
    Public Class TransactionSupplyOrder
        Public Property iTransaction_num As Long
        Public Property EntityID As Long
        Public Property VendorID As Long
        Public Property TransactionSalesOrderID As Long
        Public Property sVendor_cd As String
        Public Property sVendor_nm As String
        Public Property sStatus As String
        Public Property sYourReference As String
        Public Property iEntry_dt As Date
        Public Property iRequired_dt As Date
        Public Property DistributionAuthorised As Integer
        Public Property DistributionGoodsDispatched As Integer
        Public Property ExtendScheduleReceiveDateByHour As Integer
    End Class

    ''' <summary>Stock moving from one store to another (tbTransactionTransfer).</summary>
    Public Class TransactionTransfer
        Public Property TransactionTransferID As Long
        Public Property TransferFromEntityID As Long
        Public Property TransferToEntityID As Long
        Public Property TransferStatus As String
        Public Property TransferDate As Date
        Public Property CreateDate As Date
        ''' <summary>Date.MinValue (MxConstants.DATE_NULL) until the stores are told.</summary>
        Public Property NotifyDate As Date
        Public Property FromStote As String
        Public Property ToStore As String
    End Class

    Public Class TransactionTransferList
        Inherits List(Of TransactionTransfer)
    End Class
End Namespace
