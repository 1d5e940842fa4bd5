Namespace Global.Brinofen.Services
    Partial Public Class EntityItemService
        ''' <summary>The entity's row of the item, in a DataSet that UpdateByEntityIDItemID takes back; Nothing if it has none.</summary>
        Public Shared Function GetByEntityIDItemID(ByVal entityID As Long, ByVal itemID As Long) As DataRow
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxEntityItem_GetByEntityIDItemID", Nothing, "@EntityID", entityID, "@ItemID", itemID))
        End Function

        Public Shared Sub UpdateByEntityIDItemID(ByVal entityID As Long, ByVal itemID As Long, ByVal ds As DataSet)
            Dim row = ds.Tables(0).Rows(0)
            ServicesDb.Execute("qryMxEntityItem_UpdateByEntityIDItemID", Nothing, "@EntityID", entityID, "@ItemID", itemID, "@InUse", row("InUse"), "@InventoryUnitCost", row("InventoryUnitCost"))
        End Sub
    End Class
End Namespace
