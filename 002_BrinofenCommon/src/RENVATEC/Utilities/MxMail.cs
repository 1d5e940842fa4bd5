using System.Linq;
using System.Net;
using System.Net.Mail;
using Brinofen.Configuration;

namespace RENVATEC.Utilities
{
    /// <summary>
    /// Sends one mail through the SMTP server named by the caller, on the port of the SmtpPort
    /// setting (25 unless set).
    /// </summary>
    public static class MxMail
    {
        /// <summary>
        /// to, cc, bcc and attachments are lists separated by commas or semicolons; attachments are file paths.
        /// </summary>
        public static void SendEmailMessage(string body, string subject, string from, string to, string cc, string bcc,
            string attachments, bool isHtml, string smtpServer, ICredentialsByHost credentials)
        {
            using (var message = new MailMessage { From = new MailAddress(from), Subject = subject, Body = body, IsBodyHtml = isHtml })
            using (var client = new SmtpClient(smtpServer, MxAppSettings.SmtpPort) { Credentials = credentials })
            {
                foreach (var address in Split(to)) message.To.Add(address);
                foreach (var address in Split(cc)) message.CC.Add(address);
                foreach (var address in Split(bcc)) message.Bcc.Add(address);
                foreach (var file in Split(attachments)) message.Attachments.Add(new Attachment(file));
                client.Send(message);
            }
        }

        private static string[] Split(string list)
        {
            return (list ?? "").Split(',', ';').Select(s => s.Trim()).Where(s => s != "").ToArray();
        }
    }
}
