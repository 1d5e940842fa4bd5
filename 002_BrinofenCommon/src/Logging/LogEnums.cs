/*
 * Categories, priorities and event ids passed to the logger. LogPriority uses 10, 20 and 30, so
 * levels compare numerically and leave room between them.
 */
using StructureMap;

namespace Brinofen.Common.Logging
{
    public enum LogCategory 
    {
        General,
        MxQrouter,
        ServerManager,
        Polling,
        Webservice,
        SystemError,
		OfflineCashup,
		MxClient,
        Trace,
        Mobile
    }

    public enum LogPriority
    {
        Low = 10,
        Medium = 20,
        High = 30
    }

    public enum EventId
    {
        WinFormsEvent,
        WebEvent,
        DataError, 
        BusinessLogic, 
        Service,
        ServerManager,
        Unspecified
    }
}
