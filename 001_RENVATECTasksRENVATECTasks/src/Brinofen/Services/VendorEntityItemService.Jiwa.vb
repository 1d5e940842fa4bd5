Namespace Global.Brinofen.Services
    Partial Public Class VendorEntityItemService
        Public Shared Function CheckVendorEntityItemExists(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long) As Boolean
            Return CInt(ExecuteProcedure("qryMxVendorEntityItem_Count", "@VendorID", vendorID, "@EntityID", entityID, "@ItemID", itemID)) > 0
        End Function

        Public Shared Sub InsertVendorEntityItem(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long)
            ExecuteProcedure("qryMxVendorEntityItem_Insert", "@VendorID", vendorID, "@EntityID", entityID, "@ItemID", itemID)
        End Sub

        ''' <summary>Price, purchase unit and code of the vendor's item at every entity of the country.</summary>
        Public Shared Sub UpdateDetailsByVendorItemCountry(ByVal vendorID As Long, ByVal itemID As Long, ByVal country As String, ByVal purchasePrice As Decimal, ByVal purchaseUnit As String, ByVal vendorCode As String)
            ExecuteProcedure("qryMxVendorEntityItem_UpdateDetailsByCountry", "@VendorID", vendorID, "@ItemID", itemID, "@Country", country,
                             "@PurchasePrice", purchasePrice, "@PurchaseUnit", purchaseUnit, "@VendorCode", vendorCode)
        End Sub

        Public Shared Sub DeleteByVendorIDItemID(ByVal vendorID As Long, ByVal itemID As Long)
            ExecuteProcedure("qryMxVendorEntityItem_Delete", "@VendorID", vendorID, "@ItemID", itemID)
        End Sub
    End Class
End Namespace
