/*
 * Checks performance counters, the report-portal account helper, two Windows-only calls, and
 * WorkManager under Mono. The counter test replaces the static category table before creating
 * counters, so later code reading PerformanceMonitorService.Categories sees only the one-counter
 * test category. The WorkManager test runs in a new AppDomain and passes its figures back as
 * AppDomain data.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using Brinofen.Common.Logging;
using Brinofen.Common.PerformanceMonitoring;
using Brinofen.Common.Security;
using Brinofen.Common.Threading;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class PlatformTests
    {
        [Fact]
        public void Helper_times_runs_into_the_created_category_and_counts_failed_runs_apart()
        {
            // Mono keeps custom categories in a small shared area: the 25-counter category does not
            // fit, so the test swaps in a category of one counter.
            var categories = PerformanceMonitorService.Categories;
            // With the stock categories still in place, creating the counters throws.
            Assert.Throws<InvalidOperationException>(() => PerformanceMonitorService.CreateMissingCounters());
            categories.Clear();
            categories.Add("Test", new PerformanceMonitorCategory("Brinofen Test", "t", new Dictionary<string, CounterCreationData> {
                { "Run", new CounterCreationData("Run", "t", PerformanceCounterType.AverageCount64) } }));
            PerformanceMonitorService.CreateMissingCounters();
            // Opens each counter read-only and returns its raw value.
            Func<string, long> read = c => new PerformanceCounter("Brinofen Test", c, true).RawValue;
            var errors = new List<Exception>();
            // Errors the helper meets are collected and must stay empty.
            using (var helper = new PerformanceMonitorServiceHelper("Test", errors.Add))
            {
                helper.StartTimer("Run");
                Thread.Sleep(300);
                // The first timed run is closed with LogError rather than StopTimer. Its 300 ms
                // must not reach the average: only the quick second run is timed, keeping "Run"
                // within 0–200, while "Run Error" counts one failure.
                helper.LogError("Run");
                helper.StartTimer("Run");
                helper.StopTimer("Run");
                Assert.InRange(read("Run"), 0, 200);
                Assert.Equal(1, read("Run Error"));
                helper.DecrementCounter("Run");
                Assert.Equal(1, read("Run Base"));
            }
            Assert.Empty(errors);
        }

        [Fact]
        public void Report_portal_account_password_and_the_Windows_only_calls_under_Mono()
        {
            var portal = new ReportPortalIntegration("Portal", 42, "CORP");
            // The expected password is the first 20 characters of Encrypt applied to
            // "<name>_<id>", here "Portal_42".
            Assert.Equal(new RENVATEC.Utilities.Encoder().Encrypt("Portal_42").Substring(0, 20), portal.EntityAccountPassword);
            // Mono's System.DirectoryServices speaks LDAP only (no WinNT://), and Mono has no advapi32.
            Assert.Throws<UriFormatException>(() => portal.CreateEntityAccountRemote("127.0.0.1", "Store 42"));
            Assert.Throws<DllNotFoundException>(() => new Impersonator("u", "CORP", "p"));
        }

        public class SumWorker : Worker
        {
            public override void DoWork(object state)
            {
                // The 300 ms sleep keeps batches running long enough for the manager's waiting to
                // matter.
                Thread.Sleep(300);
                if (Ids.Contains(13)) throw new InvalidOperationException("unlucky");
                // The sum of the batch's ids plus the state passed to RunAll.
                Result = Ids.Sum() + (int)state;
            }
        }

        [Fact]
        public void WorkManager_runs_configured_batches_and_waits_without_spinning()
        {
            // Once System.Web's cache is up, Mono reads sections from the entry program's config,
            // which the test host's domain lacks; a fresh domain reads the test's App.config.
            var domain = AppDomain.CreateDomain("WorkManager", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                domain.DoCallBack(RunWorkManager);
                // Under 300 ms of CPU across runs whose workers each sleep 300 ms means the waits
                // block rather than spin.
                Assert.InRange((double)domain.GetData("cpu ms"), 0, 300);
                // Ids 1,2,3,4,5,13,7 in batches of 3 give [1,2,3] → 6 + 100 = 106, [4,5,13] →
                // throws and has no result, and [7] → 7 + 100 = 107.
                Assert.Equal("106,,107", domain.GetData("results"));
                Assert.Equal(",unlucky,", domain.GetData("errors"));
            }
            finally { AppDomain.Unload(domain); }
        }

        static void RunWorkManager()
        {
            // App.config: "Stores" from 5 ids up runs batches of 3, two at a time.
            var manager = new WorkManager<SumWorker>("Stores", new long[] { 1, 2, 3, 4, 5, 13, 7 }, new DefaultLogger());
            // TotalProcessorTime covers the whole process, not just this domain.
            var cpu = Process.GetCurrentProcess().TotalProcessorTime;
            manager.RunAll(100);
            manager.RunAll(100);
            AppDomain.CurrentDomain.SetData("cpu ms", (Process.GetCurrentProcess().TotalProcessorTime - cpu).TotalMilliseconds);
            AppDomain.CurrentDomain.SetData("results", string.Join(",", manager.GetAllResults()));
            AppDomain.CurrentDomain.SetData("errors", string.Join(",", manager.GetAllErrors().Select(e => e == null ? "" : e.Message)));
        }
    }
}
