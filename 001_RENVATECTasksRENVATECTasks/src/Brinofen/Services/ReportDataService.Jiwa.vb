Namespace Global.Brinofen.Services
    Partial Public Class ReportDataService
        ''' <summary>The day's served orders by hour: Hour, TransactionCount, DeliveryTime (seconds, added up).</summary>
        Public Shared Function GetSpeedOfServiceByDate(ByVal entityID As Long, ByVal serviceDate As Date) As DataSet
            Return ServicesDb.Fill("qryMxReportData_GetSpeedOfServiceByDate", Nothing, "@EntityID", entityID, "@ServiceDate", serviceDate)
        End Function
    End Class
End Namespace
