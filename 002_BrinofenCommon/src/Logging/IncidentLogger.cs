/*
 * Writes incident reports for an entity to text files and can email them. The public Log pairs its
 * loose arguments into a name/value dictionary, captures the caller's stack trace and hands off to
 * LogAsync, which queues the private Log on the thread pool. That worker writes the stack trace,
 * machine name, an optional CodeTrace and each value as JSON into a per-category folder. It then
 * mails the same text to any addresses configured for the category. Both entry points check the
 * enabled setting and the entity filter first, and failures go to the resolved ILogger instead of
 * being thrown.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using System.Net.Mail;
using System.Collections;
using System.Diagnostics;
using System.Data.SqlClient;
using System.Threading;
using System.Collections.Generic;
using Newtonsoft.Json;
using Brinofen.Configuration;
using Brinofen.Common.Interfaces;

namespace Brinofen.Common.Logging
{
    public class IncidentLogger
    {
        public static void Log(string category, long entityId, string entityDesc, params object[] vals)
        {
            // Returns before any work when logging is off or the entity is filtered out.
            if (!MxAppSettings.IncidentLoggingEnabled || EntityIsExcluded(entityId))
            {
                return;
            }

            try
            {
                Dictionary<string, object> paramList = new Dictionary<string, object>();

                int skip = 0;
                string prevVal = "";

                // Arguments are read as name, value, name, value: odd positions give a key via
                // ToString, and even positions give the value. Example: ("Qty", 5, "Sku", "A1")
                // gives {Qty: 5, Sku: "A1"}; a trailing unpaired name is dropped.
                foreach (var val in vals)
                {
                    skip++;

                    if (skip == 2)
                    {
                        // A repeated name throws here, and a null in a name position throws on
                        // ToString. Either is caught below, and no incident is written.
                        paramList.Add(prevVal, val);
                        skip = 0;
                    }
                    else
                    {
                        prevVal = val.ToString();
                    }
                }

                // The stack trace is taken here on the calling thread, since the queued worker
                // would only see the thread pool's stack.
                LogAsync(category, entityId, entityDesc, Environment.StackTrace, paramList);
            }
            catch (Exception exc)
            {
                IoC.Resolve<ILogger>().LogError(LogCategory.General, exc.ToString());
            }
        }

        /// <summary>
        /// Returns true, meaning skip, only when the filter is non-empty and the entity's
        /// invariant-culture id is not among its comma-separated entries, which are compared
        /// untrimmed. Example: with filter "12,40", entity 12 is logged and 7 is skipped.
        /// </summary>
        private static bool EntityIsExcluded(long entityId)
        {
            string[] exludedEntities = MxAppSettings.IncidentLoggingEntityFilter.Split(',');

            return !(string.IsNullOrEmpty(MxAppSettings.IncidentLoggingEntityFilter) || exludedEntities.Contains(entityId.ToString(System.Globalization.CultureInfo.InvariantCulture)));
        }

        public static void LogAsync(string category, long entityId, string entityDesc, string stackTrace, Dictionary<string, object> vals)
        {
            // Checked again because LogAsync is public and can be called without going through the
            // paired-argument Log.
            if (!MxAppSettings.IncidentLoggingEnabled || EntityIsExcluded(entityId))
            {
                return;
            }

            // The five-argument call binds to the private overload by exact match, not to the
            // params overload. The dictionary is handed over by reference, and the worker modifies
            // it.
            ThreadPool.QueueUserWorkItem(x => Log(category, entityId, entityDesc, stackTrace, vals));
        }

        private static void Log(string category, long entityId, string entityDesc, string stackTrace, Dictionary<string, object> vals)
        {
            try
            {
                // Each category gets its own subfolder under the temp report folder, created on
                // first use.
                string folderPath = Path.Combine(MxAppSettings.TempReportFolder, "incident-logs\\" + category);

                if (!Directory.Exists(folderPath))
                {
                    Directory.CreateDirectory(folderPath);
                }

                // The name holds the entity id, the description and the local time to the second,
                // then a new GUID, so two incidents in the same second do not share a file.
                string filePath = Path.Combine(folderPath, string.Format("entity-{0}-{3}-{1:yyMMdd-HH-mm-ss}-{2}.txt", entityId, DateTime.Now, Guid.NewGuid(), entityDesc));

                StringBuilder sb = new StringBuilder();

                // stack trace first
                sb.AppendFormat("{2}: {0}{1}{0}", "\r\n", stackTrace, "StackTrace");

                // the machine
                sb.AppendFormat("{2}: {0}{1}{0}", "\r\n", Environment.MachineName, "Machine");


                // CodeTrace, when present, is written right after the machine name. It is then
                // removed so the loop below does not write it a second time.
                if (vals.ContainsKey("CodeTrace"))
                {
                    sb.AppendFormat("{2}: {0}{1}{0}", "\r\n", vals["CodeTrace"], "CodeTrace");
                    vals.Remove("CodeTrace");   // don't log it again in the next stage
                }

                // loop through the rest of the vals
                List<string> keysToUpdate = new List<string>();

                // loop through the rest of the vals and see if it is big, convert it to a list and do a take 50.
                foreach (string key in vals.Keys)
                {
                    // Only values implementing IList are counted; other large values are written
                    // in full.
                    IList temp = vals[key] as IList;

                    if (temp != null && temp.Count > 50)
                    {
                        keysToUpdate.Add(key);
                    }
                }

                // Keys are gathered in the first loop and values replaced here, since assigning
                // into the dictionary while enumerating its keys would throw.
                foreach (string key in keysToUpdate)
                {
                    // The replacement is a lazy sequence over the first 50 elements, enumerated
                    // when it is serialized below.
                    vals[key] = (vals[key] as IList).Cast<object>().Select(l => l).Take(50);

                    sb.AppendFormat("{2}: {0}{1}{0}", "\r\n", string.Format("Parameter '{0}' was truncated to 50 elements", key), "info"); 
                }


                foreach (string key in vals.Keys)
                {
                    // Each remaining value is serialized as JSON under its key name.
                    sb.AppendFormat("{2}: {0}{1}{0}", "\r\n", JsonConvert.SerializeObject(vals[key]), key);
                }

                File.WriteAllText(filePath, sb.ToString());
                File.SetAttributes(filePath, File.GetAttributes(filePath) | FileAttributes.Compressed);
                // The email body is the same text that was written to the file.
                SendNotification(entityDesc, category, sb.ToString());

            }
            catch (Exception exc)
            {
                // This runs on a thread-pool thread, where an unhandled exception would end the
                // process, so every failure is caught and sent to the ILogger.
                IoC.Resolve<ILogger>().LogError(LogCategory.General, exc.ToString());
            }
        }

        private static void SendNotification(string entityDesc, string category, string contents)
        {
            // The setting is a '|'-separated list of "category;address" pairs. An entry matches
            // when it has exactly two parts and its category equals this one ignoring case, and
            // each match sends its own message.
            if (MxAppSettings.IncidentLoggingEmailNotification_KeyExists && !string.IsNullOrEmpty(MxAppSettings.IncidentLoggingEmailNotification))
            {
                foreach (string val in MxAppSettings.IncidentLoggingEmailNotification.Split('|'))
                {
                    string[] vals = val.Split(';');

                    if (vals.Length == 2 && vals[0].ToLower() == category.ToLower())
                    {
                        string emailAddress = vals[1];                        
                        SendNotification(entityDesc, category, contents, emailAddress);
                    }
                }
            }
        }

        private static void SendNotification(string entityDesc, string category, string contents, string emailsToSendTo)
        {
            // Mail goes through an SMTP server on the local machine.
            SmtpClient smtpClient = new SmtpClient("localhost");

            SqlConnectionStringBuilder connectionString = new SqlConnectionStringBuilder(MxAppSettings.ConnectionString);

            // The sender address is built from the database name in the application connection
            // string.
            MailMessage msg = new MailMessage
            {
                From = new MailAddress(string.Format("{0}-incident-notification@obletia.example",
                                                     connectionString.InitialCatalog)),
                Body = contents,
                Subject = string.Format("Incident '{0}' occurred as store {1}", category, entityDesc)
            };


            msg.To.Add(emailsToSendTo);

            // The message and client are disposed only here, after the asynchronous send
            // completes, because disposing them earlier would cut the send short. Send errors go
            // to the ILogger.
            smtpClient.SendCompleted += (sender, args) =>
            {
                if (args.Error != null)
                {
                    IoC.Resolve<ILogger>().LogError(LogCategory.General, args.Error.ToString());
                }
                msg.Dispose();
                smtpClient.Dispose();
            };

            // The category is passed as the user state token; the handler does not read it.
            smtpClient.SendAsync(msg, category);
        }
    }
}
