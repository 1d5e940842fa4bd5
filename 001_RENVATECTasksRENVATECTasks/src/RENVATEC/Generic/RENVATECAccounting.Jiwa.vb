Namespace Global.RENVATEC.Generic
    Partial Public Class RENVATECAccounting
        ''' <summary>The entity's sales item that is the item itself gets the cost.</summary>
        Public Shared Sub UpdateEntitySalesItem(ByVal entityID As String, ByVal itemID As String, ByVal cost As String)
            RunProcedure("qryRENVATECEntitySalesItem_UpdateCost", New Dictionary(Of String, Object) From {{"@EntityID", entityID}, {"@ItemID", itemID}, {"@Cost", cost}})
        End Sub

        ''' <summary>The entity's recipe lines that use the item cost their quantity at the entity item's unit cost.</summary>
        Public Shared Sub UpdateEntityRecipeItems(ByVal entityID As String, ByVal itemID As String)
            RunProcedure("qryRENVATECEntityRecipeItem_UpdateCost", New Dictionary(Of String, Object) From {{"@EntityID", entityID}, {"@ItemID", itemID}})
        End Sub
    End Class
End Namespace
