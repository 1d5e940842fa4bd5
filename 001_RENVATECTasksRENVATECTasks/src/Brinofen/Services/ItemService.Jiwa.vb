Namespace Global.Brinofen.Services
    Partial Public Class ItemService
        Public Shared Function GetByItemCode(ByVal itemCode As String) As DataRow
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxItem_GetByItemCode", Nothing, "@ItemCode", itemCode))
        End Function

        ''' <summary>A new item of that code; answers its ItemID.</summary>
        Public Shared Function InsertItem(ByVal itemCode As String) As Long
            Return CLng(ServicesDb.Scalar("qryMxItem_Insert", Nothing, "@ItemCode", itemCode))
        End Function

        ''' <summary>The item's row, in a DataSet that UpdateByItemId takes back.</summary>
        Public Shared Function GetByItemID(ByVal itemID As Long) As DataRow
            ' The returned row's Table.DataSet has the shape UpdateByItemId reads: the updated
            ' columns, in the first row of the first table.
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxItem_GetByItemID", Nothing, "@ItemID", itemID))
        End Function

        ''' <summary>
        ''' Writes back only Description, the four units, InventoryUnitCost, TaxableFlag and GroupID
        ''' from the first row of the first table; ItemID comes from the argument, not the row, and
        ''' other columns are ignored.
        ''' </summary>
        Public Shared Sub UpdateByItemId(ByVal ds As DataSet, ByVal itemID As Long)
            ' A DataSet with no table, or a table with no row, throws here.
            Dim row = ds.Tables(0).Rows(0)
            ' Column values pass as they are, so a DBNull in the row reaches the query as DBNull.
            ServicesDb.Execute("qryMxItem_Update", Nothing, "@ItemID", itemID, "@Description", row("Description"), "@InventoryUnit", row("InventoryUnit"),
                             "@PurchaseUnit", row("PurchaseUnit"), "@SalesUnit", row("SalesUnit"), "@StocktakeUnit1", row("StocktakeUnit1"),
                             "@InventoryUnitCost", row("InventoryUnitCost"), "@TaxableFlag", row("TaxableFlag"), "@GroupID", row("GroupID"))
        End Sub
    End Class
End Namespace
