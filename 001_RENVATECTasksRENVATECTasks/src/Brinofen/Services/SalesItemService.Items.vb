Namespace Global.Brinofen.Services
    Partial Public Class SalesItemService
        ''' <summary>
        ''' Costs every store's sales items again: an item sold as it is at its inventory unit cost,
        ''' one made to a recipe at the sum of its ingredients' quantities times their unit costs.
        ''' </summary>
        Public Shared Sub ProcessItemCosting()
            ServicesDb.Execute("qryRENVATECEntitySalesItem_ProcessItemCosting", Nothing)
        End Sub
    End Class
End Namespace
