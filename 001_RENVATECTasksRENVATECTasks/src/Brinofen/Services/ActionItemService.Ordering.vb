Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class ActionItemService
        ''' <summary>Saves the instance (a new one gets its ID), stamped modifiedDate or, with Date.MinValue, now.</summary>
        Public Shared Sub SaveInstance(ByVal instance As ActionItemInstance, ByVal modifiedDate As Date, ByVal transaction As SqlTransaction)
            With instance
                ' The first column of the save query's first row is written back as the instance's
                ' id, so a new instance keeps its id for later saves. Ids equal to Long.MinValue
                ' go through IdOrNothing as null, and DerivedInstance is sent by its id.
                .ActionItemInstanceID = CLng(ServicesDb.Query("qryRENVATECActionItemInstance_Save", transaction, "@ActionItemInstanceID", .ActionItemInstanceID,
                    "@ActionItemID", .ActionItemID, "@ActionItemDate", .ActionItemDate, "@EntityID", .EntityID, "@TransactionSalesOrderID", IdOrNothing(.TransactionSalesOrderID),
                    "@TransactionSupplyOrderID", IdOrNothing(.TransactionSupplyOrderID), "@DerivedInstanceID", If(.DerivedInstance Is Nothing, Nothing, CObj(.DerivedInstance.ActionItemInstanceID)),
                    "@NotRequired", .NotRequired, "@EntityNotifiedOverdueOrder", .EntityNotifiedOverdueOrder, "@VendorNotifiedPlaced", .VendorNotifiedPlaced,
                    "@VendorNotifiedNotPlaced", .VendorNotifiedNotPlaced, "@VendorNotifiedNotRequired", .VendorNotifiedNotRequired,
                    "@ModifiedDate", If(modifiedDate = Date.MinValue, Date.Now, modifiedDate)).Rows(0)(0))
            End With
        End Sub

        ''' <summary>
        ''' Links the order instance to the sales order and to the supply order made from it for the
        ''' item's vendor (else the first), and schedules the delivery item, if the order has one, at
        ''' the supply order's required date.
        ''' </summary>
        Public Shared Sub UpdateActionItemSupplyOrder(ByVal salesOrderID As Long, ByVal instance As ActionItemInstance)
            Dim orders = TransactionSupplyOrderService.ListBySalesOrderID(salesOrderID)
            ' Prefers the supply order whose vendor matches the action item's vendor and falls
            ' back to the first one; with no orders at all, supplyOrder is Nothing.
            Dim supplyOrder = If(orders.FirstOrDefault(Function(o) o.VendorID = instance.ActionItem.VendorID), orders.FirstOrDefault())
            ' The sales order id is set even when no supply order exists, and the instance is
            ' still saved at the end.
            instance.TransactionSalesOrderID = salesOrderID
            If supplyOrder IsNot Nothing Then
                instance.TransactionSupplyOrderID = supplyOrder.iTransaction_num
                instance.TransactionSupplyOrderStatus = supplyOrder.sStatus
                If instance.ActionItem.DerivedActionItemID <> 0 Then
                    ' Reuses the existing delivery instance, or else creates one for the derived
                    ' action item at the same store, which gets its id from SaveInstance below.
                    Dim delivery = If(instance.DerivedInstance, New ActionItemInstance With {.ActionItemID = instance.ActionItem.DerivedActionItemID, .EntityID = instance.EntityID})
                    delivery.ActionItemDate = supplyOrder.iRequired_dt
                    delivery.TransactionSupplyOrderID = supplyOrder.iTransaction_num
                    ' The delivery is saved before the order instance so that its id exists when
                    ' the instance is saved with @DerivedInstanceID.
                    SaveInstance(delivery, Date.MinValue, Nothing)
                    instance.DerivedInstance = delivery
                End If
            End If
            ' Date.MinValue makes SaveInstance stamp the save with Date.Now.
            SaveInstance(instance, Date.MinValue, Nothing)
        End Sub

        Private Shared Function IdOrNothing(ByVal id As Long) As Object
            ' Long.MinValue marks an unset id and is sent as a database null; 0 and every other
            ' value are sent as they are.
            Return If(id = Long.MinValue, Nothing, CObj(id))
        End Function
    End Class
End Namespace
