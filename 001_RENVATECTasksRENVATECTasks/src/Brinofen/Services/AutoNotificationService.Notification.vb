Imports System.Net.Mail
Imports Brinofen.BusinessObjects
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Mail by notice type: the recipients configured for the type (tbAutoNotification) get it
    ''' through the SMTP server of the settings SmtpServer and SmtpPort.
    ''' </summary>
    Partial Public Class AutoNotificationService
        ''' <summary>Every recipient configured for the notice type.</summary>
        Public Shared Function GetByNoticeType(ByVal noticeType As AutoNotification.AutoNotificationType, ByVal transaction As Object) As AutoNotificationList
            Dim list As New AutoNotificationList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECAutoNotification_ListByNoticeType", Nothing, "@NoticeTypeID", CInt(noticeType)).Rows
                list.Add(New AutoNotification With {.AutoNotificationID = CInt(row("AutoNotificationID")), .NoticeType = noticeType,
                    .EntityID = If(row("EntityID") Is DBNull.Value, 0, CLng(row("EntityID"))), .EmailAddress = CStr(row("EmailAddress"))})
            Next
            Return list
        End Function

        ''' <summary>
        ''' Mails the notice to the type's recipients for the entity (and those for every entity) and
        ''' to emailAddress (addresses separated by commas or semicolons), with the files of
        ''' attachments (paths separated by commas); an empty entity ("" or 0) gets those for every
        ''' entity only. A body with the table or line-break tags of the HTML notices goes as HTML,
        ''' any other text (a stack trace too) as plain text. False when there is nobody to send to
        ''' or the mail cannot be sent.
        ''' </summary>
        Public Shared Function SendAutoNotificationByNoticeType(ByVal noticeType As AutoNotification.AutoNotificationType, ByVal subject As String, ByVal body As String, ByVal userId As Long,
                                                                Optional ByVal entityId As Object = 0, Optional ByVal attachments As String = Nothing, Optional ByVal emailAddress As String = Nothing,
                                                                Optional ByVal transaction As Object = Nothing) As Boolean
            Dim recipients = ServicesDb.Query("qryRENVATECAutoNotification_ListForEntity", Nothing, "@NoticeTypeID", CInt(noticeType), "@EntityID", If(IsNumeric(entityId), CLng(entityId), 0L)).Rows.
                Cast(Of DataRow).Select(Function(r) CStr(r("EmailAddress"))).ToList()
            recipients.AddRange(If(emailAddress, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries))
            If recipients.All(Function(r) r.Trim() = "") Then Return False
            Try
                Using message As New MailMessage With {.From = New MailAddress(MxAppSettings.SmtpFrom), .Subject = subject, .Body = body,
                                                   .IsBodyHtml = Text.RegularExpressions.Regex.IsMatch(body, "</?(table|tr|th|td|br)\b[^<>]*>", Text.RegularExpressions.RegexOptions.IgnoreCase)},
                      client As New SmtpClient(MxAppSettings.SmtpServer, MxAppSettings.SmtpPort)
                    ' SMTP carries lines of at most 998 characters: a body with longer ones (HTML notices) goes
                    ' in Latin-1, which the mail client sends quoted-printable (wrapped).
                    If body.Split(ChrW(10)).Any(Function(l) l.Length > 998) Then message.BodyEncoding = Text.Encoding.GetEncoding("iso-8859-1")
                    For Each address In recipients.Select(Function(r) r.Trim()).Where(Function(r) r <> "").Distinct()
                        message.To.Add(address)
                    Next
                    For Each file In If(attachments, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        message.Attachments.Add(New Attachment(file))
                    Next
                    client.Send(message)
                End Using
                Return True
            Catch ex As Exception
                Trace.TraceError("Auto notification {0} not sent: {1}", noticeType, ex.Message)
                Return False
            End Try
        End Function
    End Class
End Namespace
