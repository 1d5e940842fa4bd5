Imports Brinofen.BusinessObjects
Imports Brinofen.Configuration
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services
    Partial Public Class AutoNotificationService
        ''' <summary>
        ''' Mails the notice to toAddress, or else to the addresses set up for its type (for every
        ''' store, or for this one); attachments is a comma list of files. False when there is no one
        ''' to send it to or the mail could not be sent.
        ''' </summary>
        Public Shared Function SendAutoNotificationByNoticeType(ByVal noticeType As AutoNotification.AutoNotificationType, ByVal subject As String,
                ByVal body As String, ByVal userID As Long, Optional ByVal entityID As Long = 0, Optional ByVal attachments As String = "",
                Optional ByVal toAddress As String = "", Optional ByVal context As Object = Nothing) As Boolean
            If String.IsNullOrEmpty(toAddress) Then
                toAddress = String.Join(";", ServicesUtility.Fill("qryRENVATECAutoNotification_ListRecipients", "@AutoNotificationType", CInt(noticeType),
                                                                  "@EntityID", entityID).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("EMail"))))
            End If
            If toAddress = "" Then Return False
            Try
                MxMail.SendEmailMessage(body, subject, MxAppSettings.MailFrom, toAddress, "", "", attachments, False, MxAppSettings.SmtpServer, Nothing)
                Return True
            Catch ex As Exception
                MxLogger.LogErrorToTrace("Auto notification {0} not sent: {1}", noticeType, ex)
                Return False
            End Try
        End Function
    End Class
End Namespace
