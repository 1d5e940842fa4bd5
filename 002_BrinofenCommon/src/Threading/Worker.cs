/*
 * Defines an abstract unit of work run through DoWorkAsync. Initialize must be called first, since
 * DoWorkAsync reads both the ids and the logger. DoWorkAsync logs the ids and runs the subclass's
 * DoWork. It stores any exception in Error instead of rethrowing, then records the elapsed
 * milliseconds and sets Done in a finally block.
 */
namespace Brinofen.Common.Threading {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Logging;

    /// <summary>
    /// Provides the base class for <see cref="ThreadPoolManager" />
    /// </summary>
    public abstract class Worker
    {
        public double ProcessingTime { get; set; }
        public Exception Error { get; set; }
        public object Result { get; set; }
        public abstract void DoWork(object state);
        public IEnumerable<long> Ids { get; set; }
        private ILogger Logger { get; set; }

        internal bool Done { get; set; }

        public void Initialize(IEnumerable<long> ids, ILogger logger)
        {
            Logger = logger;
            Ids = ids;
        }

        internal void DoWorkAsync(object state)
        {
            var start = DateTime.Now;
            // Joins the ids into one comma-separated string for the log lines; for example, ids 3
            // and 7 give "3,7".
            var id = string.Join(",", Ids.Select(x => x.ToString()).ToArray());
            Logger.LogInformationToTrace(LogPriority.Medium,
                "Brinofen.Common.Threading.Worker - Work queued for ids: {0}",
                id);
            try {
                this.DoWork(state);
            } catch (Exception ex) {
                Logger.LogError(LogCategory.General,
                    "Brinofen.Common.Threading.Worker - Error performing work: {0}",
                    ex.Message);
                this.Error = ex;
            } finally {
                ProcessingTime = (DateTime.Now - start).TotalMilliseconds;
                Logger.LogInformationToTrace(LogPriority.Medium,
                    "Brinofen.Common.Threading.Worker - Completed work on ids : {0}, duration : {1}ms",
                    id, ProcessingTime);

                // Set in the finally block, so Done becomes true whether DoWork succeeded or
                // threw.
                this.Done = true;
            }
        }
    }
}
