Namespace Global.Brinofen.BusinessObjects
    ''' <summary>An inventory item (tbItem).</summary>
    Partial Public Class Item
        ''' <summary>
        ''' Long like EntityItem.ItemID, so a store's record and its item compare without
        ''' conversion.
        ''' </summary>
        Public Property ItemID As Long
        Public Property ItemCode As String
        Public Property Description As String
    End Class
End Namespace
