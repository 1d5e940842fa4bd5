/*
 * Logging contract that StructureMap registers as a singleton, so the container hands out one
 * shared instance. Most methods come in two forms. The short form takes a category or priority
 * plus a message format and its arguments. The long form also takes an event id, a priority, a
 * title and a dictionary of extra properties. The plain methods take an int priority, the ToTrace
 * variants take a LogPriority, and LogMessage also takes an explicit TraceEventType severity.
 */
using System.Collections.Generic;
using StructureMap;

namespace Brinofen.Common.Logging
{
    [PluginFamily(Scope = InstanceScope.Singleton)]
    public interface ILogger
    {
        bool LogToDebugger { set; get; }
        void LogError(LogCategory logCategory, string messageFormat, params object[] parameters);
        void LogError(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
         void LogWarning(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
         void LogWarning(LogCategory category, string messageFormat, params object[] parameters);
        void LogInformation(LogCategory logCategory, string messageFormat, params object[] parameters);
        void LogInformation(LogCategory category, EventId eventId, int priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
        void LogInformationToTrace(LogCategory category, EventId eventId, LogPriority priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
        /// <summary>
        /// This is the shortest overload: only a message format and its arguments, with no
        /// category, event id or priority.
        /// </summary>
        void LogInformationToTrace(string messageFormat, params object[] parameters);
        void LogInformationToTrace(LogPriority priority, string messageFormat, params object[] parameters);
        void LogWarningToTrace(LogCategory category, EventId eventId, LogPriority priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
        void LogWarningToTrace(LogPriority priority, string messageFormat, params object[] parameters);
        void LogWarningToTrace(string messageFormat, params object[] parameters);
        void LogErrorToTrace(LogCategory category, EventId eventId, LogPriority priority, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
        void LogErrorToTrace(LogPriority priority, string messageFormat, params object[] parameters);
        void LogErrorToTrace(string messageFormat, params object[] parameters);
        /// <summary>
        /// This is the most general entry, where the caller picks the severity itself as a
        /// System.Diagnostics.TraceEventType.
        /// </summary>
        void LogMessage(LogCategory category, EventId eventId, LogPriority priority, System.Diagnostics.TraceEventType severity, string title, IDictionary<string, object> extraProperties, string messageFormat, params object[] parameters);
    }
}
