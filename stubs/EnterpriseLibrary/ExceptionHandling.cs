// Stands in for Enterprise Library 5's Exception Handling block (ExceptionPolicy.HandleException):
// every policy logs the exception through the Logging stand-in, with the policy name as its
// category, and ends with NotifyRethrow, i.e. returns true so the caller rethrows.
using System;
using System.Diagnostics;
using Microsoft.Practices.EnterpriseLibrary.Logging;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public static class ExceptionPolicy
    {
        public static bool HandleException(Exception exceptionToHandle, string policyName)
        {
            if (exceptionToHandle == null) throw new ArgumentNullException("exceptionToHandle");
            var entry = new LogEntry
            {
                Title = "Exception handled by " + policyName,
                Message = exceptionToHandle.ToString(), // type, message, stack and inner exceptions
                Severity = TraceEventType.Error,
                ActivityId = Guid.NewGuid()
            };
            entry.Categories.Add(policyName);
            Logger.Write(entry);
            return true;
        }
    }
}
