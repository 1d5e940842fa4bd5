Namespace Global.Brinofen.Ordering.BusinessObjects
    ''' <summary>A vendor's code for an item at one store (tbVendorEntityItem).</summary>
    Partial Public Class VendorEntityItem
        Public Property VendorEntityItemID As Long
        Public Property VendorID As Long
        Public Property EntityID As Long
        Public Property ItemID As Long
        ''' <summary>
        ''' The vendor's own code for the item, which GetLatestReceivedByVendorEntityItem takes
        ''' along with the vendor, store and item ids.
        ''' </summary>
        Public Property VendorCode As String
        Public Property VendorDescription As String
        ''' <summary>
        ''' These three dates are nullable, so a code may lack an introduction, discontinue or last
        ''' purchase date.
        ''' </summary>
        Public Property IntroductionDate As Date?
        Public Property DiscontinueDate As Date?
        Public Property LastPurchaseDate As Date?
    End Class

    Partial Public Class VendorEntityItemList
        Inherits List(Of VendorEntityItem)
    End Class
End Namespace
