Imports System.Net.Mail
Imports Brinofen.BusinessObjects
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    Partial Public Class AutoNotificationService
        ''' <summary>
        ''' E-mails the notice to the recipients tbAutoNotification names for its type and the store
        ''' (or all stores, 0), through the SMTP server of the settings SmtpServer and SmtpPort, from
        ''' MailFrom; userID (the user it is sent for, 0: the system) does not change the mail.
        ''' False when there is no recipient.
        ''' </summary>
        Public Shared Function SendAutoNotificationByNoticeType(ByVal noticeType As AutoNotification.AutoNotificationType, ByVal subject As String, ByVal body As String, ByVal userID As Long, ByVal entityID As Long) As Boolean
            Dim recipients = ItemsDb.Query("qryRENVATECAutoNotification_ListRecipients", Nothing, "@AutoNotificationType", noticeType.ToString(), "@EntityID", entityID).Rows.Cast(Of DataRow)().Select(Function(r) r("EmailAddress").ToString()).ToArray()
            If recipients.Length = 0 Then Return False
            Using client As New SmtpClient(MxAppSettings.SmtpServer, MxAppSettings.SmtpPort), message As New MailMessage(MxAppSettings.MailFrom, String.Join(",", recipients), subject, body)
                client.Send(message)
            End Using
            Return True
        End Function
    End Class
End Namespace
