/*
 * Every public method funnels into Write, which formats the message, builds one Enterprise Library
 * LogEntry, files it under the category's enum name and passes it to Logger.Write. The shortcut
 * methods differ only in the severity, priority and event id they fix. The LogError overload that
 * takes only a category uses High priority, Error severity and EventId.Unspecified, and the three
 * ToTrace methods file under the Trace category with Low, Normal or High priority. Priority
 * travels as a plain int, so a caller can pass any number and is not limited to the LogPriority
 * members.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Microsoft.Practices.EnterpriseLibrary.Logging;

namespace RENVATEC.Utilities
{
    /// <summary>
    /// The tasks' logger: every call becomes one Enterprise Library log entry filed under the
    /// category's name.
    /// </summary>
    public static class MxLogger
    {
        public enum LogCategory
        {
            /// <summary>
            /// Each member's name, not its number, becomes the category string written on the
            /// entry, so renaming a member changes which configured category receives its entries.
            /// </summary>
            General, Error, RENVATECTasks, Tasks, Task, DataIntegrity, DeviceAdapter, Exception,
            Polling, System, Logic, Information, Trace
        }

        public enum EventId
        {
            /// <summary>
            /// These values are written as the entry's numeric EventId by declaration order:
            /// Unspecified is 0, WindowsServiceTask 1, and so on up to TaskError 12. Inserting or
            /// reordering members shifts the ids already in use.
            /// </summary>
            Unspecified, WindowsServiceTask, Processing, Database, TaskProcessing, Log, Log_Interface,
            LabourGeneral, PollingQueueError, MxToRcMainLoop, ConnectSqlError, TaskFailed, TaskError
        }

        public enum LogPriority
        {
            /// <summary>
            /// The spaced values leave room between levels. Callers of the int overloads may pass
            /// values between or outside them, such as 15.
            /// </summary>
            LogDebug = 0, CaptureDebug = 5, Low = 10, Normal = 20, High = 30
        }

        public static void LogMessage(LogCategory category, EventId eventId, LogPriority priority, TraceEventType severity, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            Write(category, eventId, (int)priority, severity, title, extraProperties, messageFormat, parameters);
        }

        public static void LogError(LogCategory category, string messageFormat, params object[] parameters)
        {
            Write(category, EventId.Unspecified, (int)LogPriority.High, TraceEventType.Error, string.Empty, null, messageFormat, parameters);
        }

        public static void LogError(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            Write(category, eventId, priority, TraceEventType.Error, title, extraProperties, messageFormat, parameters);
        }

        public static void LogWarning(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            Write(category, eventId, priority, TraceEventType.Warning, title, extraProperties, messageFormat, parameters);
        }

        public static void LogInformation(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            Write(category, eventId, priority, TraceEventType.Information, title, extraProperties, messageFormat, parameters);
        }

        public static void LogInformationToTrace(string messageFormat, params object[] parameters)
        {
            Write(LogCategory.Trace, EventId.Unspecified, (int)LogPriority.Low, TraceEventType.Information, string.Empty, null, messageFormat, parameters);
        }

        public static void LogWarningToTrace(string messageFormat, params object[] parameters)
        {
            Write(LogCategory.Trace, EventId.Unspecified, (int)LogPriority.Normal, TraceEventType.Warning, string.Empty, null, messageFormat, parameters);
        }

        public static void LogErrorToTrace(string messageFormat, params object[] parameters)
        {
            Write(LogCategory.Trace, EventId.Unspecified, (int)LogPriority.High, TraceEventType.Error, string.Empty, null, messageFormat, parameters);
        }

        private static void Write(LogCategory category, EventId eventId, int priority, TraceEventType severity, string title, IDictionary<string, object> extraProperties, string messageFormat, object[] parameters)
        {
            string message;
            try
            {
                // With no parameters the text is used verbatim, so a plain message that contains
                // braces, such as "{x}", is logged as is instead of going through string.Format
                // and throwing.
                message = parameters == null || parameters.Length == 0 ? messageFormat : string.Format(messageFormat, parameters);
            }
            catch (FormatException)
            {
                // A format string that does not match its arguments, such as "{1}" with one
                // parameter, makes string.Format throw FormatException. The raw format text is
                // logged instead, so the entry is not lost.
                message = messageFormat;
            }
            // A new Guid is drawn for every entry, so ActivityId never links two entries together,
            // even two from the same operation.
            var entry = new LogEntry { EventId = (int)eventId, Title = title, Message = message, Priority = priority, Severity = severity, ActivityId = Guid.NewGuid() };
            entry.Categories.Add(category.ToString());
            // The source is a dictionary with unique keys and the entry is newly built, so these
            // Adds cannot meet a duplicate key. A null map simply adds nothing.
            if (extraProperties != null)
                foreach (var pair in extraProperties)
                    entry.ExtendedProperties.Add(pair.Key, pair.Value);
            Logger.Write(entry);
        }
    }
}
