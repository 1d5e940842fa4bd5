Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class AutoNotificationService
        ''' <summary>The scheduled orders report to the vendor's mail address (and the report's recipients for every store).</summary>
        Public Shared Function SendScheduledOrdersReportAutoNotificationToVendor(ByVal vendorID As Long, ByVal subject As String, ByVal body As String, ByVal userId As Long,
                                                                                 ByVal entityId As Long, ByVal transaction As Object) As Boolean
            ' The vendor's Email is the extra address. When the vendor lookup gives Nothing, ?.
            ' yields Nothing and only the configured ScheduledOrdersReport recipients are mailed.
            ' With none of those either, the result is False. No files are attached.
            Return SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.ScheduledOrdersReport, subject, body, userId, entityId, Nothing,
                                                    VendorService.GetVendorByVendorID(vendorID)?.Email, transaction)
        End Function
    End Class
End Namespace
