Namespace Global.Brinofen.Services
    Partial Public Class TransactionCashDetailService
        ''' <summary>The trading day's net sales: Sales_Excl_GST.</summary>
        Public Shared Function GetNetSalesByEntityStartDate(ByVal entityID As Long, ByVal startDate As Date) As DataRow
            ' GetFirstRow gives Nothing when the procedure returns no row, as GetXSLTExport relies
            ' on, so callers must check for it.
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxTransactionCashDetail_GetNetSalesByEntityStartDate", Nothing, "@EntityID", entityID, "@StartDate", startDate))
        End Function

        ''' <summary>Totals from startTime up to endTime: CustomerCount, NetSales, Tax, GrossSales, AvgSpeedOfService (0, for the caller).</summary>
        Public Shared Function GetSalesByEntityDateRange(ByVal entityID As Long, ByVal startTime As DateTime, ByVal endTime As DateTime) As DataRow
            ' The row covers startTime up to endTime. Its columns are read by name, for example
            ' NetSales by GetNetSalesByEntityDateRange.
            Return ServicesUtility.GetFirstRow(ServicesDb.Fill("qryMxTransactionCashDetail_GetSalesByEntityDateRange", Nothing, "@EntityID", entityID, "@StartTime", startTime, "@EndTime", endTime))
        End Function

        Public Shared Function GetNetSalesByEntityDateRange(ByVal entityID As Long, ByVal startTime As DateTime, ByVal endTime As DateTime) As Double
            ' The row is indexed directly. If there is no row, this throws NullReferenceException,
            ' and a DBNull NetSales makes CDbl throw InvalidCastException.
            Return CDbl(GetSalesByEntityDateRange(entityID, startTime, endTime)("NetSales"))
        End Function
    End Class
End Namespace
