Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects
Imports Brinofen.Common.Data

Namespace Global.Brinofen.Services
    Partial Public Class EntityItemService
        ''' <summary>The store's items in use that were introduced before the date (or have no introduction date).</summary>
        Public Shared Function ListInUseByIntroDate(ByVal entityID As Long, ByVal introducedBefore As Date, ByVal transaction As SqlTransaction) As EntityItemList
            Dim list As New EntityItemList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECEntityItem_ListInUseByIntroDate", transaction, "@EntityID", entityID, "@IntroDate", introducedBefore).Rows
                list.Add(New EntityItem With {.EntityID = row("EntityID"), .ItemID = row("ItemID"), .InUse = row("InUse"),
                    .LastPurchaseDate = If(ServicesDb.DateOrNothing(row("LastPurchaseDate")), MxConstants.DATETIME_NULL),
                    .LastSalesDate = If(ServicesDb.DateOrNothing(row("LastSalesDate")), MxConstants.DATETIME_NULL),
                    .LastTransferDate = If(ServicesDb.DateOrNothing(row("LastTransferDate")), MxConstants.DATETIME_NULL),
                    .LastStockAdjustDate = If(ServicesDb.DateOrNothing(row("LastStockAdjustDate")), MxConstants.DATETIME_NULL),
                    .LastStockCountDate = ServicesDb.DateOrNothing(row("LastStockCountDate"))})
            Next
            Return list
        End Function

        ''' <summary>Saves the item's InUse for its store and item.</summary>
        Public Shared Sub UpdateByItemIDEntityID(ByVal entityItem As EntityItem, ByVal transaction As SqlTransaction)
            ServicesDb.Execute("qryRENVATECEntityItem_UpdateByItemIDEntityID", transaction, "@EntityID", entityItem.EntityID, "@ItemID", entityItem.ItemID, "@InUse", entityItem.InUse)
        End Sub

        ''' <summary>Marks the bill-of-materials production not yet cleared as cleared; answers its stores and items (EntityID, ItemID).</summary>
        Public Shared Function ClearBOMProduction() As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(ServicesDb.Query("qryRENVATECEntityItem_ClearBOMProduction", Nothing))
            Return ds
        End Function

        ''' <summary>
        ''' The units used per thousand of sales (UPT) of each store's items on the day before the
        ''' date, from the polled sales and the sales items' recipes (EntityID, ItemID, BusinessDate, UPT).
        ''' </summary>
        Public Shared Function ListCalculatedUPTValues(ByVal day As Date) As DataTable
            Return ServicesDb.Query("qryRENVATECEntityItem_ListCalculatedUPT", Nothing, "@BusinessDate", day)
        End Function

        ''' <summary>Bulk-copies the values into tbEntityItemUPTTemp, then moves them onto the store items' UPT.</summary>
        Public Shared Sub InsertCalculatedUPTIntoTempTable(ByVal values As DataTable)
            DataHelper.BulkInsert(values.CreateDataReader(), "tbEntityItemUPTTemp", Nothing, Nothing)
            ServicesDb.Execute("qryRENVATECEntityItem_UpdateUPTFromTemp", Nothing)
        End Sub
    End Class
End Namespace
