Namespace Global.Brinofen.Services
    Partial Public Class XSLTTradingDayExportStatusService
        Public Shared Sub AddExportStatus(ByVal entityID As Long, ByVal exportDate As Date, ByVal xsltManagerID As Long, ByVal status As XSLTService.ExportStatus)
            ' The status is stored as its enum integer, Success 0 and Failed 1 by declaration
            ' order. The filled result is discarded.
            ServicesDb.Fill("qryRENVATECXSLTTradingDayExportStatus_Add", Nothing, "@EntityID", entityID, "@ExportDate", exportDate, "@XSLTManagerID", xsltManagerID, "@Status", CInt(status))
        End Sub
    End Class
End Namespace
