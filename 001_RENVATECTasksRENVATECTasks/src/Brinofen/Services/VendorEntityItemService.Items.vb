Imports System.Data.SqlClient
Imports Brinofen.Ordering.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class VendorEntityItemService
        ''' <summary>The vendor codes of the store's item.</summary>
        Public Shared Function ListByEntityItemID(ByVal entityID As Long, ByVal itemID As Long, ByVal transaction As SqlTransaction) As VendorEntityItemList
            ' Builds one VendorEntityItem per row for the store and item, reading inside the
            ' caller's transaction when one is passed.
            Dim list As New VendorEntityItemList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECVendorEntityItem_ListByEntityItemID", transaction, "@EntityID", entityID, "@ItemID", itemID).Rows
                ' The ID columns are assigned straight from the row and rely on implicit
                ' conversion. The three dates go through DateOrNothing, and code and description
                ' through ToString, so a null gives an empty string.
                list.Add(New VendorEntityItem With {.VendorEntityItemID = row("VendorEntityItemID"), .VendorID = row("VendorID"), .EntityID = row("EntityID"), .ItemID = row("ItemID"),
                    .VendorCode = row("VendorCode").ToString(), .VendorDescription = row("VendorDescription").ToString(),
                    .IntroductionDate = ServicesDb.DateOrNothing(row("IntroductionDate")), .DiscontinueDate = ServicesDb.DateOrNothing(row("DiscontinueDate")),
                    .LastPurchaseDate = ServicesDb.DateOrNothing(row("LastPurchaseDate"))})
            Next
            Return list
        End Function

        ''' <summary>Records the vendor code's last purchase: its date, unit cost and amount.</summary>
        Public Shared Sub UpdatePurchaseInfo(ByVal vendorID As Long, ByVal entityID As Long, ByVal itemID As Long, ByVal vendorCode As String, ByVal purchaseDate As Date, ByVal unitCost As Decimal, ByVal amount As Decimal, Optional ByVal transaction As SqlTransaction = Nothing)
            ' Stores purchaseDate as the last purchase date together with the unit cost and
            ' amount; with no transaction it runs on its own.
            ServicesDb.Execute("qryRENVATECVendorEntityItem_UpdatePurchaseInfo", transaction, "@VendorID", vendorID, "@EntityID", entityID, "@ItemID", itemID, "@VendorCode", vendorCode,
                            "@LastPurchaseDate", purchaseDate, "@UnitCost", unitCost, "@Amount", amount)
        End Sub

        Public Shared Sub Discontinue(ByVal vendorEntityItemID As Long, ByVal discontinueDate As Date, ByVal transaction As SqlTransaction)
            ' Marks one vendor item row, found by its own ID, with the discontinue date, inside
            ' the caller's transaction.
            ServicesDb.Execute("qryRENVATECVendorEntityItem_Discontinue", transaction, "@VendorEntityItemID", vendorEntityItemID, "@DiscontinueDate", discontinueDate)
        End Sub
    End Class
End Namespace
