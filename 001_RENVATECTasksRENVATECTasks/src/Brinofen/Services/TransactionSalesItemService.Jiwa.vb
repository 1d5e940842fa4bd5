Namespace Global.Brinofen.Services
    Partial Public Class TransactionSalesItemService
        ''' <summary>Sales from startTime up to endTime by group: SalesItemGroup, NetSales, Quantity.</summary>
        Public Shared Function GetGroupSalesByEntityDateRange(ByVal entityID As Long, ByVal startTime As DateTime, ByVal endTime As DateTime) As DataSet
            Return ServicesDb.Fill("qryMxTransactionSalesItem_GetGroupSalesByEntityDateRange", Nothing, "@EntityID", entityID, "@StartTime", startTime, "@EndTime", endTime)
        End Function
    End Class
End Namespace
