Imports StructureMap
Imports Brinofen.Ordering.BusinessObjects
Imports Brinofen.Ordering.Services.Interfaces
Imports Brinofen.Services

Namespace Global.Brinofen.Ordering.Services
    <Pluggable("Default")>
    Partial Public Class TransactionReceiveLogService
        Implements ITransactionReceiveLogService

        Public Function GetLatestReceivedByVendorEntityItem(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long, ByVal vendorCode As String) As TransactionReceiveLog Implements ITransactionReceiveLogService.GetLatestReceivedByVendorEntityItem
            Dim rows = ServicesDb.Query("qryRENVATECTransactionReceiveLog_GetLatestByVendorEntityItem", Nothing, "@VendorID", vendorID, "@EntityID", entityID, "@ItemID", itemID, "@VendorCode", vendorCode).Rows
            ' With no matching receipt the method returns Nothing, not an empty object, so callers
            ' must check for it.
            If rows.Count = 0 Then Return Nothing
            ' Only the first row is read, so the query's ordering decides which receipt counts as
            ' the latest; the columns are assigned by implicit conversion, so a DBNull value fails
            ' here.
            Return New TransactionReceiveLog With {.ReceivedDate = rows(0)("ReceivedDate"), .InventoryUnitCost = rows(0)("InventoryUnitCost"), .InventoryAmt = rows(0)("InventoryAmt")}
        End Function
    End Class
End Namespace
