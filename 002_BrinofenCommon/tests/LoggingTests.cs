/*
 * Covers logging and IoC: what the IoC container hands out, the text DefaultLogger gives Trace
 * listeners, and IncidentLogger's per-entity files. Trace output is captured by a listener added
 * around the calls. Incident files are polled for because they may appear after Log returns.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Brinofen.Common.Logging;
using Brinofen.Configuration;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class LoggingTests
    {
        public class Clock { }
        /// <summary>
        /// Job takes a Clock in its constructor, so Resolve can be shown passing an explicit
        /// argument through.
        /// </summary>
        public class Job { public Job(Clock clock) { Clock = clock; } public Clock Clock; }
        public interface INotRegistered { }

        [Fact]
        public void IoC_gives_the_pluggable_singleton_logger_explicit_arguments_and_null_when_unregistered()
        {
            var logger = IoC.Resolve<ILogger>();
            Assert.IsType<DefaultLogger>(logger);
            Assert.Same(logger, IoC.Resolve<ILogger>());
            // The same singleton is also reachable under the name "ILogger".
            Assert.Same(logger, IoC.ResolveByName<ILogger>("ILogger"));
            var clock = new Clock();
            Assert.Same(clock, IoC.Resolve<Job>(clock).Clock);
            Assert.Null(IoC.ResolveOrNull<INotRegistered>());
        }

        class Capture : TraceListener
        {
            public readonly List<string> Lines = new List<string>();
            /// <summary>
            /// Each event is recorded as source|type|id|message under a lock. Write and WriteLine
            /// are ignored, so only structured trace events count.
            /// </summary>
            public override void TraceEvent(TraceEventCache c, string source, TraceEventType type, int id, string message) { lock (Lines) Lines.Add(source + "|" + type + "|" + id + "|" + message); }
            public override void Write(string m) { }
            public override void WriteLine(string m) { }
        }

        [Fact]
        public void DefaultLogger_writes_category_severity_event_priority_and_properties()
        {
            var capture = new Capture();
            Trace.Listeners.Add(capture);
            try
            {
                var log = new DefaultLogger();
                // The test expects EventId.Service to appear as event id 4 and the passed 25 as
                // "priority 20". Title, formatted message and properties should end the line as
                // "t: poll late {Store=7}".
                log.LogWarning(LogCategory.Polling, EventId.Service, 25, "t", new Dictionary<string, object> { { "Store", 7 } }, "{0} late", "poll");
                // "bad {0" is a malformed format string. It is expected to be written as-is, under
                // source Trace, type Error, id 6 and priority 30.
                log.LogErrorToTrace("bad {0");
            }
            finally { Trace.Listeners.Remove(capture); }
            Assert.Contains(capture.Lines, l => l.StartsWith("Polling|Warning|4|") && l.Contains("priority 20") && l.EndsWith("t: poll late {Store=7}"));
            Assert.Contains(capture.Lines, l => l.StartsWith("Trace|Error|6|") && l.Contains("priority 30") && l.EndsWith(": bad {0"));
        }

        [Fact]
        public void IncidentLogger_writes_a_file_for_listed_entities_only()
        {
            var dir = Path.Combine(Path.GetTempPath(), "incidents-" + Guid.NewGuid().ToString("N"));
            // Incident logging is switched on for entities 7 and 9 only, with files written under
            // a fresh temp folder.
            MxAppSettingsBase.Provider = new MxSettingsProvider(new NameValueCollection {
                { "IncidentLoggingEnabled", "true" }, { "IncidentLoggingEntityFilter", "7,9" }, { "TempReportFolder", dir } });
            // Entity 8 is not in the filter, so it must produce no file.
            IncidentLogger.Log("Stock", 8, "Other", "Qty", 1);
            IncidentLogger.Log("Stock", 7, "Main", "Qty", 5, "CodeTrace", "step 3", "Ids", Enumerable.Range(0, 60).ToList());
            string[] files = { };
            // Polls every 100 ms for up to 10 s until the first file exists and contains "Ids",
            // since the file can appear before it is complete.
            for (var i = 0; i < 100 && (files.Length == 0 || !File.ReadAllText(files[0]).Contains("Ids")); i++)
            {
                Thread.Sleep(100);
                if (Directory.Exists(dir)) files = Directory.GetFiles(dir, "entity-*", SearchOption.AllDirectories);
            }
            Assert.Contains("entity-7-Main-", Assert.Single(files));
            var text = File.ReadAllText(files[0]);
            // The file separates each label and its value with "\r\n".
            Assert.Contains("Machine: \r\n" + Environment.MachineName + "\r\n", text);
            Assert.Contains("CodeTrace: \r\nstep 3", text);
            Assert.Contains("Qty: \r\n5", text);
            // The 60-item list is cut to its first 50 items, 0 through 49, and the cut is noted in
            // the text.
            Assert.Contains("truncated to 50", text);
            Assert.Contains("Ids: \r\n[0,1,", text);
            Assert.Contains(",49]", text);
            Directory.Delete(dir, true);
        }
    }
}
