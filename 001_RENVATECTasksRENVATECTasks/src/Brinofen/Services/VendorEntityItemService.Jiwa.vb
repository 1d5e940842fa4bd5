Namespace Global.Brinofen.Services
    Partial Public Class VendorEntityItemService
        Public Shared Function CheckVendorEntityItemExists(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long) As Boolean
            ' True when the count query returns more than zero; the scalar must convert to
            ' Integer.
            Return CInt(ServicesDb.Scalar("qryMxVendorEntityItem_Count", Nothing, "@VendorID", vendorID, "@EntityID", entityID, "@ItemID", itemID)) > 0
        End Function

        Public Shared Sub InsertVendorEntityItem(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long)
            ' Adds the vendor-store-item link without looking for an existing one;
            ' CheckVendorEntityItemExists answers that beforehand.
            ServicesDb.Execute("qryMxVendorEntityItem_Insert", Nothing, "@VendorID", vendorID, "@EntityID", entityID, "@ItemID", itemID)
        End Sub

        ''' <summary>Price, purchase unit and code of the vendor's item at every entity of the country.</summary>
        Public Shared Sub UpdateDetailsByVendorItemCountry(ByVal vendorID As Long, ByVal itemID As Long, ByVal country As String, ByVal purchasePrice As Decimal, ByVal purchaseUnit As String, ByVal vendorCode As String)
            ' One call applies the same price, purchase unit and vendor code to the vendor's item
            ' across the country's entities.
            ServicesDb.Execute("qryMxVendorEntityItem_UpdateDetailsByCountry", Nothing, "@VendorID", vendorID, "@ItemID", itemID, "@Country", country,
                             "@PurchasePrice", purchasePrice, "@PurchaseUnit", purchaseUnit, "@VendorCode", vendorCode)
        End Sub

        Public Shared Sub DeleteByVendorIDItemID(ByVal vendorID As Long, ByVal itemID As Long)
            ' Takes no entity ID, so the delete is keyed on the vendor and item alone.
            ServicesDb.Execute("qryMxVendorEntityItem_Delete", Nothing, "@VendorID", vendorID, "@ItemID", itemID)
        End Sub
    End Class
End Namespace
