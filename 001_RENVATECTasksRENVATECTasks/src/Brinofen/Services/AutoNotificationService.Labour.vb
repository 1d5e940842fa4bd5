Namespace Global.Brinofen.Services
    Partial Public Class AutoNotificationService
        ''' <summary>Mails a work order notice to the type's recipients and to emailAddress; attachments as in SendAutoNotificationByNoticeType.</summary>
        Public Shared Function SendAssetWorkOrderStatusChange(ByVal noticeType As BusinessObjects.AutoNotification.AutoNotificationType, ByVal subject As String, ByVal emailAddress As String,
                                                              ByVal body As String, ByVal attachments As String, ByVal userId As Long, ByVal entityId As Long) As Boolean
            Return SendAutoNotificationByNoticeType(noticeType, subject, body, userId, entityId, attachments, emailAddress)
        End Function
    End Class
End Namespace
