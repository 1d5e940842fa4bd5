/*
 * Splits a sequence of long ids into batches, creates one T worker per batch and runs the workers
 * on the thread pool in rounds of at most a given number at a time. Batch size and thread count
 * come either from a named configuration entry, looked up with the id count, or from explicit
 * arguments. RunAll calls PrepareWorkers to rebuild the worker queue, then drains it round by
 * round, and each finished round is moved into CompletedWorkers. GetAllResults, GetAllErrors and
 * HasErrors read that list, so they are meaningful only after RunAll returns, and each new RunAll
 * clears the previous run's workers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Brinofen.Common.Logging;
using Brinofen.Configuration;
using Brinofen.Configuration.WorkManager;

namespace Brinofen.Common.Threading
{
    public class WorkManager<T> where T : Worker
    {
        public WorkManager(string configName, IEnumerable<long> idsToProcess, ILogger logger) : this(idsToProcess, logger)
        {
            // The chained constructor has already run, so IdsToProcess is set before Count()
            // enumerates it. A missing section falls back to a default instance so that
            // FindWorkSetting is still called.
            var config = ConfigurationHelper.GetSection<WorkManagerConfigurationSection>() ?? new WorkManagerConfigurationSection();
            Settings = config.FindWorkSetting(configName, IdsToProcess.Count());
        }

        /// <summary>
        /// Leaves Settings null, so only the overloads that take an explicit batch size and thread
        /// count can be used.
        /// </summary>
        public WorkManager(IEnumerable<long> idsToProcess, ILogger logger)
        {
            IdsToProcess = idsToProcess;
            Logger = logger;

            CompletedWorkers = new List<Worker>();
        }

        private Queue<Worker> Workers { get; set; }
        private List<Worker> CompletedWorkers { get; set; }
        private ILogger Logger { get; set; }
        private IEnumerable<long> IdsToProcess { get; set; }
        private WorkSettingConfigurationElement Settings { get; set; }

        protected void PrepareWorkers()
        {
            if (Settings == null)
                throw new InvalidOperationException("No settings were loaded from configuration. Use PrepareWorkers(int storeBatchSize).");

            PrepareWorkers(Settings.BatchSize);
        }

        protected void PrepareWorkers(int batchSize)
        {
            Logger.LogInformationToTrace(LogPriority.Medium, "Preparing workers to run query with {0} stores per query", batchSize);

            Workers = new Queue<Worker>();
            var idsToProcess = IdsToProcess.ToArray();

            // batchSize must be at least 1: with zero, Take returns nothing, no id is removed and
            // the loop never ends. For example, ids 1..5 with batchSize 2 give the batches [1,2],
            // [3,4] and [5].
            while (idsToProcess.Any())
            {
                Logger.LogInformationToTrace(LogPriority.Low, "Preparing... {0} ids remaining", idsToProcess.Count());
                var storeIdsInBatch = idsToProcess.Take(batchSize).ToArray();

                // Needs a public parameterless constructor on T; the batch and logger are handed
                // over through Initialize instead.
                var worker = Activator.CreateInstance<T>();
                worker.Initialize(storeIdsInBatch, Logger);
                Workers.Enqueue(worker);

                // Except also removes duplicates, so an id listed twice is processed only once
                // unless both copies fall in the same Take.
                idsToProcess = idsToProcess.Except(storeIdsInBatch).ToArray();
            }
        }

        public void RunAll(object state)
        {
            if (Settings == null)
                throw new InvalidOperationException("No settings were loaded from configuration. Either define WorkManagerConfigurationSection or call RunAll(int batchSize, int threads, object state).");

            RunAll(Settings.BatchSize, Settings.Threads, state);
        }

        public void RunAll(int batchSize, int threads, object state)
        {
            PrepareWorkers(batchSize);
            // Only this run's workers should feed the results and errors, so the previous run's
            // are cleared.
            CompletedWorkers.Clear();

            Logger.LogInformationToTrace(LogPriority.Medium, "Running all workers in batches of {0} concurrent threads. Total Workers {1}", threads, Workers.Count);
            var start = DateTime.Now;

            while (Workers.Count > 0)
            {
                var runningWorkers = new List<Worker>();
                // Each round starts up to threads workers and shares one state object among them.
                // For example, 5 workers with threads 2 run in rounds of 2, 2 and 1. A round
                // starts only after the whole previous round is Done. If threads is 0 or less, no
                // worker is dequeued and the outer loop never ends.
                for (var i = 0; i < threads; i++)
                {
                    if (Workers.Count == 0) break;

                    var work = Workers.Dequeue();
                    runningWorkers.Add(work);

                    ThreadPool.QueueUserWorkItem(work.DoWorkAsync, state);
                }

                // Waits, polling every 10 ms, until every worker in the round sets Done. A worker
                // that never sets Done blocks RunAll forever.
                while (runningWorkers.Any(x => !x.Done))
                {
                    Thread.Sleep(10);
                }

                CompletedWorkers.AddRange(runningWorkers);
            }

            Logger.LogInformationToTrace(LogPriority.Medium, "Completed! Ran all workers in {0:0.00} minutes.", (DateTime.Now - start).TotalMinutes);
        }

        public IEnumerable<object> GetAllResults()
        {
            // Lazy selection over CompletedWorkers, in batch order, one entry per worker.
            return CompletedWorkers.Select(x => x.Result);
        }

        public IEnumerable<Exception> GetAllErrors()
        {
            // Yields one entry per worker, with null for workers that had no error; HasErrors
            // tests for any non-null entry.
            return CompletedWorkers.Select(x => x.Error);
        }

        public bool HasErrors()
        {
            return CompletedWorkers.Any(x => x.Error != null);
        }
    }
}
