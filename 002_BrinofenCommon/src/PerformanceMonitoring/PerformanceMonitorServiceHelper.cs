/*
 * Times named operations and sends counter updates for one fixed category to the static
 * PerformanceMonitorService. Every exception from those calls goes to Handler instead of escaping.
 * Each counter name owns at most one Stopwatch. StartTimer creates or restarts it, and StopTimer
 * adds its elapsed whole milliseconds to the counter of the same name and zeroes it. LogError
 * discards the run and increments the "<name> Error" counter instead. Dispose treats any timer
 * still running as a failed operation. PerformanceMonitorCategory just groups a category name,
 * help text and counter creation data.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace Brinofen.Common.PerformanceMonitoring
{
    public class PerformanceMonitorServiceHelper : IDisposable
    {
        /// <summary>
        /// Keyed by counter name. StartTimer adds entries and nothing removes them. A timer that is
        /// not running always holds zero elapsed time, because StopTimer and LogError both reset
        /// it.
        /// </summary>
        private Dictionary<string, Stopwatch> _timers;
        private bool _disposed;
        public PerformanceMonitorErrorHandler Handler { get; private set; }

        public string CategoryName;

        /// <summary>
        /// Without an error handler, a no-op DefaultErrorHandler is installed, so counter failures
        /// and invalid StopTimer calls are silently ignored.
        /// </summary>
        public PerformanceMonitorServiceHelper(string CategoryName, PerformanceMonitorErrorHandler ErrorHandler = null)
        {
            this.CategoryName = CategoryName;
            _timers = new Dictionary<string, Stopwatch>();

            if (ErrorHandler != null)
            {
                Handler = ErrorHandler;
            }
            else
            {
                Handler = new PerformanceMonitorErrorHandler(DefaultErrorHandler);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The _disposed flag makes repeat calls do nothing. With Disposing false, no timers are
        /// touched and the object is only marked disposed.
        /// </summary>
        public void Dispose(bool Disposing)
        {
            if (!_disposed)
            {
                if (Disposing)
                {
                    foreach (KeyValuePair<string, Stopwatch> Timer in _timers)
                    {
                        if (Timer.Value.IsRunning)
                        {
                            try
                            {
                                // LogError stops and resets the timer; the dictionary itself is
                                // not modified during this loop.
                                LogError(Timer.Key);
                            }
                            catch (Exception ex)
                            {
                                if (Handler != null)
                                {
                                    Handler(ex);
                                }
                            }
                        }
                    }
                }
                _disposed = true;
            }
        }

        private void DefaultErrorHandler(Exception ex)
        {
        }

        /// <summary>
        /// On a timer that is already running, the interval so far is first recorded through
        /// StopTimer. Two starts 40 ms apart followed by a stop 60 ms later add 40 and then 60 to
        /// the counter, not 100.
        /// </summary>
        public void StartTimer(string CounterName)
        {
            if (_timers.ContainsKey(CounterName))
            {
                if (_timers[CounterName].IsRunning)
                {
                    StopTimer(CounterName);
                    _timers[CounterName].Start();
                }
                else
                {
                    _timers[CounterName].Start();
                }
            }
            else
            {
                _timers.Add(CounterName, new Stopwatch());
                _timers[CounterName].Start();
            }
        }

        /// <summary>
        /// A name never started, or a timer already stopped, is reported to Handler as an
        /// IndexOutOfRangeException rather than thrown.
        /// </summary>
        public void StopTimer(string CounterName)
        {
            if (_timers.ContainsKey(CounterName) && _timers[CounterName].IsRunning)
            {
                _timers[CounterName].Stop();
                // ElapsedMilliseconds truncates, so a 2.9 ms run adds 2.
                IncrementCounterBy(CounterName, _timers[CounterName].ElapsedMilliseconds);
                _timers[CounterName].Reset();
            }
            else if (Handler != null)
            {
                Handler(new IndexOutOfRangeException(
                            String.Format("Unable to stop timer, Counter name {0} not found or is not running.", CounterName)));
            }
        }

        public void IncrementCounter(string CounterName)
        {
            try
            {
                PerformanceMonitorService.IncrementCounter(CategoryName, CounterName);
            }
            catch (Exception ex)
            {
                if (Handler != null)
                {
                    Handler(ex);
                }
            }
        }

        public void IncrementCounterBy(string CounterName, long Value)
        {
            try
            {
                PerformanceMonitorService.IncrementCounterBy(CategoryName, CounterName, Value);
            }
            catch (Exception ex)
            {
                if (Handler != null)
                {
                    Handler(ex);
                }
            }
        }

        public void DecrementCounter(string CounterName)
        {
            try
            {
                PerformanceMonitorService.DecrementCounter(CategoryName, CounterName);
            }
            catch (Exception ex)
            {
                if (Handler != null)
                {
                    Handler(ex);
                }
            }
        }

        public void DecrementCounterBy(string CounterName, long Value)
        {
            try
            {
                PerformanceMonitorService.DecrementCounterBy(CategoryName, CounterName, Value);
            }
            catch (Exception ex)
            {
                if (Handler != null)
                {
                    Handler(ex);
                }
            }
        }

        public void SetCounterValue(string CounterName, long Value)
        {
            try
            {
                PerformanceMonitorService.SetCounterValue(CategoryName, CounterName, Value);
            }
            catch (Exception ex)
            {
                if (Handler != null)
                {
                    Handler(ex);
                }
            }
        }

        /// <summary>
        /// Marks an operation as failed: a running timer's interval is dropped, and the counter
        /// named by appending " Error" is incremented, so "Save" becomes "Save Error". The error
        /// counter is incremented even when no timer exists for the name.
        /// </summary>
        public void LogError(string CounterName)
        {
            if (_timers.ContainsKey(CounterName) && _timers[CounterName].IsRunning)
            {
                // The timer is stopped and reset, so its elapsed time is neither added to the
                // timing counter nor carried into the next run.
                _timers[CounterName].Reset();
            }
            IncrementCounter(CounterName + " Error");
        }
    }

    public class PerformanceMonitorCategory
    {
        public string Name;
        public string HelpText;
        /// <summary>
        /// The constructor stores the caller's dictionary itself, so later changes to that
        /// dictionary show up here.
        /// </summary>
        public Dictionary<string, CounterCreationData> Counters;

        public PerformanceMonitorCategory(string CategoryName, string CategoryHelpText,
                                          Dictionary<string, CounterCreationData> CounterList)
        {
            Name = CategoryName;
            HelpText = CategoryHelpText;
            Counters = CounterList;
        }
    }
}
