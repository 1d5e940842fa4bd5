Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class ItemService
        ''' <summary>
        ''' Answers Nothing when the query finds no row; otherwise builds an Item from the first
        ''' row's ItemCode and Description, with ItemID taken from the argument and other properties
        ''' left at defaults.
        ''' </summary>
        Public Shared Function GetByItemID_Reader(ByVal itemID As Long, ByVal transaction As SqlTransaction) As Item
            Dim rows = ServicesDb.Query("qryRENVATECItem_GetByItemID", transaction, "@ItemID", itemID).Rows
            Return If(rows.Count = 0, Nothing, New Item With {.ItemID = itemID, .ItemCode = rows(0)("ItemCode").ToString(), .Description = rows(0)("Description").ToString()})
        End Function
    End Class
End Namespace
