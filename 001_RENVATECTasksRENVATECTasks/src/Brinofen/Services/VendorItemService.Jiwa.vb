Namespace Global.Brinofen.Services
    Partial Public Class VendorItemService
        ''' <summary>The vendor's items whose code starts with filter ("" for all): ItemID, ItemCodeOnly, VendorCode, PurchasePrice.</summary>
        Public Shared Function ListByVendorID(ByVal vendorID As Long, ByVal filter As String) As DataSet
            ' The vendor ID and filter string go to the query unchanged, and the filled DataSet is
            ' returned as the query produced it.
            Return ServicesDb.Fill("qryMxVendorItem_ListByVendorID", Nothing, "@VendorID", vendorID, "@Filter", filter)
        End Function

        Public Shared Function CheckVendorItemExists(ByVal vendorID As Long, ByVal itemID As Long) As Boolean
            ' Same count pattern as the entity-level check: any count above zero means the
            ' vendor-item link exists.
            Return CInt(ServicesDb.Scalar("qryMxVendorItem_Count", Nothing, "@VendorID", vendorID, "@ItemID", itemID)) > 0
        End Function

        Public Shared Sub InsertVendorItem(ByVal vendorID As Long, ByVal itemID As Long)
            ' Inserts without looking for an existing link; CheckVendorItemExists answers that
            ' beforehand.
            ServicesDb.Execute("qryMxVendorItem_Insert", Nothing, "@VendorID", vendorID, "@ItemID", itemID)
        End Sub

        Public Shared Sub UpdatePriceCodeByVendorIDItemID(ByVal vendorID As Long, ByVal itemID As Long, ByVal purchasePrice As Decimal, ByVal vendorCode As String)
            ' Sets price and vendor code for the one vendor-item pair, outside any transaction.
            ServicesDb.Execute("qryMxVendorItem_UpdatePriceCode", Nothing, "@VendorID", vendorID, "@ItemID", itemID, "@PurchasePrice", purchasePrice, "@VendorCode", vendorCode)
        End Sub

        Public Shared Sub DeleteByVendorIDItemID(ByVal vendorID As Long, ByVal itemID As Long)
            ' Deletes the vendor-item pair; the per-entity rows have their own delete in
            ' VendorEntityItemService.
            ServicesDb.Execute("qryMxVendorItem_Delete", Nothing, "@VendorID", vendorID, "@ItemID", itemID)
        End Sub
    End Class
End Namespace
