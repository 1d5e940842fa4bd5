/*
 * Turns the logging interface's many overloads into one call shape and writes each entry through
 * the Enterprise Library static logger. Every public method funnels into LogMessage, which formats
 * the text, builds a LogEntry with severity, priority, event id and category, copies any extra
 * properties and writes it. Overloads that take an int priority pass it through MapPriority first.
 * The short overloads fill in an unspecified event id, High priority and an empty title.
 */
using System;
using StructureMap;
using System.Diagnostics;
using System.Collections.Generic;
using Microsoft.Practices.EnterpriseLibrary.Logging;

namespace Brinofen.Common.Logging
{
    /// <summary>
    /// The StructureMap attribute marks this class as a pluggable implementation under the name
    /// given.
    /// </summary>
    [Pluggable("ILogger")]
    public class DefaultLogger : ILogger
    {
        public bool LogToDebugger { get; set; }

        /// <summary>
        /// The int priority is not cast directly; MapPriority turns any out-of-range or in-between
        /// value into a LogPriority first.
        /// </summary>
        public void LogError(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            LogMessage(category, eventId, MapPriority(priority), TraceEventType.Error, title, extraProperties, messageFormat, parameters);
        }


        public void LogError(LogCategory category, string messageFormat, params object[] parameters)
        {
            LogMessage(category, EventId.Unspecified, LogPriority.High, TraceEventType.Error, "", null, messageFormat, parameters);
        }


        public void LogWarning(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            LogMessage(category, eventId, MapPriority(priority), TraceEventType.Warning, title, extraProperties, messageFormat, parameters);
        }


        public void LogWarning(LogCategory category, string messageFormat, params object[] parameters)
        {
            LogMessage(category, EventId.Unspecified, LogPriority.High, TraceEventType.Warning, "", null, messageFormat, parameters);
        }


        public void LogInformation(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            LogMessage(category, eventId, MapPriority(priority), TraceEventType.Information, title, extraProperties, messageFormat, parameters);
        }


        public void LogInformation(LogCategory category, string messageFormat, params object[] parameters)
        {
            LogMessage(category, EventId.Unspecified, LogPriority.High, TraceEventType.Information, "", null, messageFormat, parameters);
        }


        /// <summary>
        /// Every ToTrace overload writes to LogCategory.Trace; the category argument here is not
        /// used in building the entry.
        /// </summary>
        public void LogInformationToTrace(LogCategory category, EventId eventId, LogPriority priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, eventId, priority, TraceEventType.Information, title, extraProperties, messageFormat, parameters);
        }

        public void LogInformationToTrace(string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, EventId.Unspecified, LogPriority.High, TraceEventType.Information, string.Empty, null, messageFormat, parameters);
        }

        public void LogInformationToTrace(LogPriority priority, string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, EventId.Unspecified, priority, TraceEventType.Information,
                       string.Empty, null, messageFormat, parameters);
        }


        public void LogWarningToTrace(LogCategory category, EventId eventId, LogPriority priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, eventId, priority, TraceEventType.Warning, title, extraProperties, messageFormat, parameters);
        }

        public void LogWarningToTrace(LogPriority priority, string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, EventId.Unspecified, priority, TraceEventType.Warning,
                       string.Empty, null, messageFormat, parameters);
        }

        public void LogWarningToTrace(string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, EventId.Unspecified, LogPriority.High, TraceEventType.Warning, string.Empty, null, messageFormat, parameters);
        }


        public void LogErrorToTrace(LogCategory category, EventId eventId, LogPriority priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, eventId, priority, TraceEventType.Error, title, extraProperties, messageFormat, parameters);
        }

        public void LogErrorToTrace(LogPriority priority, string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, EventId.Unspecified, priority, TraceEventType.Error,
                       string.Empty, null, messageFormat, parameters);
        }

        public void LogErrorToTrace(string messageFormat, params object[] parameters)
        {
            LogMessage(LogCategory.Trace, EventId.Unspecified, LogPriority.High, TraceEventType.Error, string.Empty, null, messageFormat, parameters);
        }



        /// <summary>
        /// Virtual, so a subclass can change how entries are built or written while every overload
        /// above still routes through it.
        /// </summary>
        public virtual void LogMessage(LogCategory category, EventId eventId, LogPriority priority, TraceEventType severity, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters)
        {
            string message;

            try
            {
                // With messageFormat "{0} of {1}" and parameters (3, 7), the message is "3 of 7".
                message = string.Format(messageFormat, parameters);
            }
            catch (Exception)
            {
                // A format that does not match its parameters, such as "{0} of {1}" with one
                // parameter, throws, and so does a null format. In that case the raw format string
                // is used, so the entry is still written.
                message = messageFormat;
            }

            // EventId and priority are stored as their integer values. Each entry gets its own new
            // ActivityId, so separate calls share none.
            var logMessage = new LogEntry
            {
                EventId = (int)eventId,
                Title = title,
                Message = message,
                Priority = (int)priority,
                Severity = severity,
                ActivityId = Guid.NewGuid()
            };

            // The entry carries exactly one category, the enum member's name; the logging
            // configuration uses categories to route entries.
            logMessage.Categories.Add(category.ToString());

            // A null dictionary is allowed and simply adds no extended properties.
            if (extraProperties != null)
            {
                foreach (var key in extraProperties.Keys)
                {
                    logMessage.ExtendedProperties.Add(key, extraProperties[key]);
                }
            }

            // Routing, filtering and formatting are decided by the Enterprise Library logging
            // configuration, not here.
            Microsoft.Practices.EnterpriseLibrary.Logging.Logger.Write(logMessage);
        }

        /// <summary>
        /// Example: 10, 20 and 30 are cast straight to the enum, 25 becomes Medium, and 5, 0 or 40
        /// stay High.
        /// </summary>
        private static LogPriority MapPriority(int priorityToMap)
        {
            var result = LogPriority.High;

            if (priorityToMap >= 10 && priorityToMap <= 30)
            {
                // Only these three exact values are cast; every other value inside the range maps
                // to Medium.
                if (priorityToMap == 30 || priorityToMap == 20 || priorityToMap == 10)
                {
                    result = (LogPriority) priorityToMap;
                }
                else
                {
                    result = LogPriority.Medium;
                }
            }

            return result;
        }
    }
}
