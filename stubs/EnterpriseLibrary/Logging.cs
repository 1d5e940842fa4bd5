// Stands in for Enterprise Library 5's Logging block (LogEntry, Logger.Write): an entry is
// formatted as one text and written to the System.Diagnostics.Trace listeners, so the program's
// app.config <system.diagnostics> decides where it lands.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogEntry
    {
        public int EventId { get; set; }
        public string Title { get; set; }
        public string Message { get; set; }
        public int Priority { get; set; }
        public TraceEventType Severity { get; set; } = TraceEventType.Information;
        public Guid ActivityId { get; set; }
        public ICollection<string> Categories { get; } = new List<string>();
        public IDictionary<string, object> ExtendedProperties { get; } = new Dictionary<string, object>();
    }

    public static class Logger
    {
        public static void Write(LogEntry log)
        {
            var categories = string.Join(", ", log.Categories);
            var text = string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} [{2}] priority {3}, activity {4}: {5}: {6}",
                DateTime.Now, log.Severity, categories, log.Priority, log.ActivityId, log.Title, log.Message);
            if (log.ExtendedProperties.Count > 0)
                text += " {" + string.Join("; ", log.ExtendedProperties.Select(p => p.Key + "=" + p.Value)) + "}";

            // Each listener's own filter (app.config) decides by severity, as Trace.TraceError does.
            var cache = new TraceEventCache();
            foreach (TraceListener listener in Trace.Listeners)
            {
                lock (listener)
                {
                    listener.TraceEvent(cache, categories, log.Severity, log.EventId, text);
                    if (Trace.AutoFlush) listener.Flush();
                }
            }
        }
    }
}
