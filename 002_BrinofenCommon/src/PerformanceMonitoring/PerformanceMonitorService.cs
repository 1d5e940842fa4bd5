using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;

namespace Brinofen.Common.PerformanceMonitoring
{
    /// <summary>
    /// Static registry of single-instance counters. The static constructor builds live counter
    /// handles, and CreateMissingCounters rebuilds them after it creates a category, so the other
    /// public methods assume the category exists on the machine.
    /// </summary>
    public static class PerformanceMonitorService
    {
        /// <summary>
        /// Holds the managed performance counters for real-time updating. The Dictionary is keyed using the CategoryName + CounterName strings.
        /// </summary>
        private static readonly Dictionary<string, PerformanceCounter> PerformanceCounters;

        /// <summary>
        /// Appended to a counter name to form its companion base counter, and to form its
        /// dictionary key. Changing it orphans base counters already registered on the machine.
        /// </summary>
        private const string BASE_SUFFIX = " Base";
        /// <summary>
        /// Appended to every counter name to form its companion error counter. Like the base
        /// suffix, it must match what is registered on the machine.
        /// </summary>
        private const string ERROR_SUFFIX = " Error";

        /// <summary>
        /// Holds the metadata about the performance counters we wish to monitor. The Dictionaries are keyed using the CategoryName, CounterName, and CounterHelp strings.
        /// </summary>
        public static readonly Dictionary<string, PerformanceMonitorCategory> Categories = new Dictionary<string, PerformanceMonitorCategory>
        {
            {"Forecasting",
                new PerformanceMonitorCategory(
                    "Brinofen Server Manager",
                    "This counter set contains performance measures for Obletia",
                    new Dictionary<string, CounterCreationData>
                    {
                        {"Retrieve Forecast Duration", new CounterCreationData("Retrieve AWS Forecast Duration", "This is the duration in milliseconds that it takes to retrieve a forecast from AWS, excluding any processing of that data beyond deserialization.", PerformanceCounterType.AverageCount64)},
                        {"Import Forecast Duration", new CounterCreationData("Import Forecast Duration", "This is the duration in milliseconds that it takes to import a forecast, excluding retrieval and deserialization.", PerformanceCounterType.AverageCount64)},
                        
                        {"Get Forecast Status Duration", new CounterCreationData("Get Forecast Status Duration", "This is the duration in milliseconds that it takes to retrieve forecast statuses for a single store.", PerformanceCounterType.AverageCount64)},
                        {"Get All Forecast Statuses Duration", new CounterCreationData("Get All AWS Forecast Statuses Duration", "This is the duration in milliseconds that it takes to retrieve forecast statuses for all stores.", PerformanceCounterType.AverageCount64)},

                        {"Get All YCF Files Duration", new CounterCreationData("Get All YCF Files Duration", "This is the duration in milliseconds that it takes to retrieve YCF Import files for all stores.", PerformanceCounterType.AverageCount64)},
                        {"Get YCF File Duration", new CounterCreationData("Get YCF File Duration", "This is the duration in milliseconds that it takes to retrieve a YCF Import file for one store.", PerformanceCounterType.AverageCount64)},
                        {"Get All SafetyStock Files Duration", new CounterCreationData("Get All SafetyStock Files Duration", "This is the duration in milliseconds that it takes to retrieve SafetyStock Import files for all stores.", PerformanceCounterType.AverageCount64)},
                        {"Get SafetyStock File Duration", new CounterCreationData("Get SafetyStock File Duration", "This is the duration in milliseconds that it takes to retrieve a SafetyStock Import file for one store.", PerformanceCounterType.AverageCount64)},

                        {"Forecasting Pipeline Duration", new CounterCreationData("Forecasting Pipeline Duration", "This is the duration in milliseconds that it takes to execute all stages of the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Update Event Profile History Pipeline Stage Duration", new CounterCreationData("Update Event Profile History Pipeline Stage Duration", "This is the duration in milliseconds that it takes to update event profile history in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Retrieve Forecast Config Pipeline Stage Duration", new CounterCreationData("Retrieve Forecast Config Pipeline Stage Duration", "This is the duration in milliseconds that it takes to retrieve forecast configuration in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Validate Business Day Open Pipeline Stage Duration", new CounterCreationData("Validate Business Day Open Pipeline Stage Duration", "This is the duration in milliseconds that it takes to validate whether the business day is open for the forecast date in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Retrieve Forecast Actuals Pipeline Stage Duration", new CounterCreationData("Retrieve Forecast Actuals Pipeline Stage Duration", "This is the duration in milliseconds that it takes to retrieve forecast actuals in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Generate Raw Forecast Pipeline Stage Duration", new CounterCreationData("Generate Raw Forecast Pipeline Stage Duration", "This is the duration in milliseconds that it takes to generate a raw forecast from the actuals in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Generate System Forecast Pipeline Stage Duration", new CounterCreationData("Generate System Forecast Pipeline Stage Duration", "This is the duration in milliseconds that it takes to generate a system forecast from the raw forecast in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Adjust System Forecast Pipeline Stage Duration", new CounterCreationData("Adjust System Forecast Pipeline Stage Duration", "This is the duration in milliseconds that it takes to execute all of the system forecast adjusters in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Round System Forecast Pipeline Stage Duration", new CounterCreationData("Round System Forecast Pipeline Stage Duration", "This is the duration in milliseconds that it takes to round the system forecast in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Generate Manager Forecast Pipeline Stage Duration", new CounterCreationData("Generate Manager Forecast Pipeline Stage Duration", "This is the duration in milliseconds that it takes to generate the manager forecast from the system forecast in the forecast pipeline.", PerformanceCounterType.AverageCount64)},
                        {"Finalize Successful Forecast Pipeline Stage Duration", new CounterCreationData("Finalize Successful Forecast Pipeline Stage Duration", "This is the duration in milliseconds that it takes to finalize a successful forecast at the end of the forecast pipeline.", PerformanceCounterType.AverageCount64)},

                        {"Maximum Sales Processing Message Age", new CounterCreationData("Maximum Sales Processing Message Age", "This is the maximum age of a message in any of the Sales Processing Queues.", PerformanceCounterType.NumberOfItems64)},
                        {"Maximum Sales Data Message Age", new CounterCreationData("Maximum Sales Data Message Age", "This is the maximum age of a message in any of the Sales Data Queues.", PerformanceCounterType.NumberOfItems64)},
                        {"Maximum Inventory Message Age", new CounterCreationData("Maximum Inventory Message Age", "This is the maximum age of a message in any of the Inventory Queues.", PerformanceCounterType.NumberOfItems64)},
                        {"Maximum Database Maintenance Message Age", new CounterCreationData("Maximum Database Maintenance Message Age", "This is the maximum age of a message in any of the Database Maintenance Queues.", PerformanceCounterType.NumberOfItems64)},
                        {"Maximum Forecast Message Age", new CounterCreationData("Maximum Forecast Message Age", "This is the maximum age of a message in any of the Forecast Queues.", PerformanceCounterType.NumberOfItems64)},
                        {"Maximum Forecast Adjustment Message Age", new CounterCreationData("Maximum Forecast Adjustment Message Age", "This is the maximum age of a message in any of the Forecast Adjustment Queues.", PerformanceCounterType.NumberOfItems64)},
                    })}
        };

        /// <summary>
        /// This runs BuildCounters once, and that can block the first caller for up to 10 x 500 ms
        /// (about 5 s) while it waits for the category to exist.
        /// </summary>
        static PerformanceMonitorService()
        {
            PerformanceCounters = new Dictionary<string, PerformanceCounter>();
            BuildCounters();
        }

        /// <summary>
        /// Validates the counters defined in the custom categories and creates any missing categories or counters. 
        /// Only supports counters of type PerformanceCounterCategoryType.SingleInstance as this is what the balance of the service supports with regard to updating counters.
        /// </summary>
        public static void CreateMissingCounters()
        {
            // Only adds categories or counters that are missing. A counter whose type or help text
            // changed but whose name is unchanged is not detected here.
            var setUp = false;
            foreach (var category in Categories.Values)
            {
                if (!PerformanceCounterCategory.Exists(category.Name))
                {
                    // If the category does not exist, create it.
                    SetupCategory(category.Name, category.HelpText, category.Counters.Values);
                    setUp = true;
                }
                else
                {
                    // If the category does exist, check the counters. If they're missing, we need to delete ALL the counters and recreate the category ON A REBOOT
                    // This is because we cannot add counters to an existing category, and we also cannot delete specific counters from a category.
                    var countersMissing = false;
                    // Only the primary counters are checked. Missing base or error companions do
                    // not trigger a rebuild.
                    foreach (var counter in category.Counters.Values)
                    {
                        if (!PerformanceCounterCategory.CounterExists(counter.CounterName, category.Name))
                        {
                            // Category exists but counter does not - therefore counter is missing
                            countersMissing = true;
                        }
                    }

                    if (countersMissing)
                    {
                        // Deleting drops every counter in the category, so any live
                        // PerformanceCounter handles in this or other processes stop reporting
                        // until they are recreated.
                        PerformanceCounterCategory.Delete(category.Name);
                        SetupCategory(category.Name, category.HelpText, category.Counters.Values);
                        setUp = true;
                    }
                }
            }

            // The handles built by the static constructor point at no counter, or at deleted ones.
            if (setUp)
            {
                PerformanceCounters.Clear();
                BuildCounters();
            }
        }

        /// <summary>
        /// Creates a performance counter category with all composite counters.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CategoryHelpText"></param>
        /// <param name="Counters"></param>
        private static void SetupCategory(string CategoryName, string CategoryHelpText, ICollection<CounterCreationData> Counters)
        {
            // Each entry is followed by its base counter, because the OS pairs a composite counter
            // with the counter that comes next in the collection. The base must therefore come
            // right after its counter.
            var counterCollection = new CounterCreationDataCollection();

            foreach (var counter in Counters)
            {
                counterCollection.Add(counter);

                // Calculated counters require a base counter. Add it here. 
                if (IsCounterTypeComposite(counter.CounterType))
                {
                    // The base reuses the parent's help text. Its type comes from
                    // GetBaseCounterType, for example AverageCount64 gets AverageBase.
                    counterCollection.Add(new CounterCreationData(counter.CounterName + BASE_SUFFIX, counter.CounterHelp, GetBaseCounterType(counter.CounterType)));
                }

                // Add an error tracking counter, so that in case of an exception, we can count the errors without failing altogether.
                counterCollection.Add(new CounterCreationData(counter.CounterName + ERROR_SUFFIX, "This is the number of errors encountered while trying to measure the counter \"" + counter.CounterName + "\"", PerformanceCounterType.CounterDelta64));
            }

            // SingleInstance matches the PerformanceCounter constructor used in BuildCounters,
            // which passes no instance name.
            PerformanceCounterCategory.Create(CategoryName, CategoryHelpText, PerformanceCounterCategoryType.SingleInstance, counterCollection);
        }

        /// <summary>
        /// Builds the PerformanceCounters collection from the Categories, waiting for the custom category to exist on the machine.
        /// Also creates the calculated counters and their base counterpart.
        /// </summary>
        private static void BuildCounters()
        {
            // Only the first category is polled. With more categories, the others are assumed to
            // exist once this one does.
            var categoryExists = false;
            var maxAttempts = 10;
            var numAttempts = 0;

            // There may be a delay in defining the
            //      counters if the category or counters
            //      has just been deleted and re-added.
            while (!categoryExists && numAttempts < maxAttempts)
            {
                // FirstOrDefault on an empty Categories would give a default pair with a null
                // Value, so at least one category must stay defined.
                categoryExists = PerformanceCounterCategory.Exists(Categories.FirstOrDefault().Value.Name);

                if (!categoryExists)
                {
                    numAttempts++;
                    Thread.Sleep(500);
                }
            }

            // If the category never appears, PerformanceCounters stays empty and every update
            // throws KeyNotFoundException from ValidateCounter until CreateMissingCounters runs.
            if (categoryExists)
            {
                foreach (var category in Categories)
                {
                    // Keys use the dictionary key (category.Key, counter.Key), while the machine
                    // names use the Name and CounterName values. The two can differ, for example
                    // "Retrieve Forecast Duration" is registered as "Retrieve AWS Forecast
                    // Duration".
                    foreach (var counter in category.Value.Counters)
                    {
                        // A counter added to Categories after the category was created is not on
                        // the machine yet; it stays out until CreateMissingCounters rebuilds.
                        if (!PerformanceCounterCategory.CounterExists(counter.Value.CounterName, category.Value.Name))
                            continue;

                        //normal counter
                        var pc = new PerformanceCounter(category.Value.Name, counter.Value.CounterName, false)
                        {
                            RawValue = 0
                        };

                        // Add throws on duplicate keys, so two counter keys must never collide
                        // after the suffixes are appended.
                        PerformanceCounters.Add(GetPerformanceCounterKey(category.Key, counter.Key), pc);

                        // If this counter is one of the estimator special counters (type AverageTimer32) you also need to add a secondary 
                        //      counter that refers to the base value to calculate the average variable. Without this, performance counter
                        //      monitors may throw an exception trying to determine the actual average value from the raw value and the counter type.
                        if (IsCounterTypeComposite(counter.Value.CounterType))
                        {
                            // The RawValue = 0 resets the shared machine-wide value, so starting a
                            // second process also clears any counts already recorded by the first.
                            var pcb = new PerformanceCounter(category.Value.Name, counter.Value.CounterName + BASE_SUFFIX, false)
                            {
                                RawValue = 0
                            };

                            PerformanceCounters.Add(GetPerformanceCounterKey(category.Key, counter.Key + BASE_SUFFIX), pcb);
                        }

                        // Also create a secondary counter for errors.
                        var pce = new PerformanceCounter(category.Value.Name, counter.Value.CounterName + ERROR_SUFFIX, false)
                        {
                            RawValue = 0
                        };

                        PerformanceCounters.Add(GetPerformanceCounterKey(category.Key, counter.Key + ERROR_SUFFIX), pce);
                    }
                }
            }
        }

        /// <summary>
        /// Increments the counter (and corresponding base counter if it exists) by one.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        public static void IncrementCounter(string CategoryName, string CounterName)
        {
            // Validation runs before the base is touched, so an unknown name throws without
            // changing any counter.
            ValidateCounter(CategoryName, CounterName);
            // The base is bumped first. For AverageCount64, each call adds one sample: two calls
            // with 300 and 500 give (300+500)/2 = 400 ms.
            IncrementIfAverage(CategoryName, CounterName);

            PerformanceCounters[GetPerformanceCounterKey(CategoryName, CounterName)].Increment();
        }

        /// <summary>
        /// Increments the counter (and corresponding base counter if it exists) by a specific amount.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        /// <param name="Value"></param>
        public static void IncrementCounterBy(string CategoryName, string CounterName, long Value)
        {
            ValidateCounter(CategoryName, CounterName);
            IncrementIfAverage(CategoryName, CounterName);

            // Average counters expect one IncrementBy per measurement. A call with Value 0 still
            // raises the sample count.
            PerformanceCounters[GetPerformanceCounterKey(CategoryName, CounterName)].IncrementBy(Value);
        }

        /// <summary>
        /// Decrements the counter by one.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        public static void DecrementCounter(string CategoryName, string CounterName)
        {
            // DOESN'T Decrement any secondary counters like BASE_SUFFIX or ERROR_SUFFIX.
            DecrementCounterBy(CategoryName, CounterName, 1);
        }

        /// <summary>
        /// Decrements the counter by a specific amount.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        /// <param name="Value"></param>
        public static void DecrementCounterBy(string CategoryName, string CounterName, long Value)
        {
            // DOESN'T Decrement any secondary counters like BASE_SUFFIX or ERROR_SUFFIX.
            ValidateCounter(CategoryName, CounterName);
            PerformanceCounters[GetPerformanceCounterKey(CategoryName, CounterName)].IncrementBy(Value * -1);
        }

        /// <summary>
        /// Sets the counter equal to Value (and increments the corresponding base counter if it exists)
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        /// <param name="Value"></param>
        public static void SetCounterValue(string CategoryName, string CounterName, long Value)
        {
            ValidateCounter(CategoryName, CounterName);
            IncrementIfAverage(CategoryName, CounterName);

            // On a composite counter, setting RawValue still bumps the base, which skews the
            // reported average. The NumberOfItems64 age counters are not composite, so they are
            // unaffected.
            PerformanceCounters[GetPerformanceCounterKey(CategoryName, CounterName)].RawValue = Value;
        }

        /// <summary>
        /// Verifies that the performance counter exists in the collection.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        public static void ValidateCounter(string CategoryName, string CounterName)
        {
            if (!PerformanceCounters.ContainsKey(GetPerformanceCounterKey(CategoryName, CounterName)))
            {
                throw new KeyNotFoundException(string.Format("Counter {0} not defined. Please add it to {1} before attempting to use it.", CounterName, CategoryName));
            }
        }

        /// <summary>
        /// Increments the average base counter (only) if the counter is composite.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        private static void IncrementIfAverage(string CategoryName, string CounterName)
        {
            // Base and error keys are not in Categories, so the recursive IncrementCounter call on
            // a base stops here and never adds a further base.
            if (Categories.ContainsKey(CategoryName) && Categories[CategoryName].Counters.ContainsKey(CounterName))
            {
                if (IsCounterTypeComposite(Categories[CategoryName].Counters[CounterName].CounterType))
                {
                    var baseCounterName = CounterName + BASE_SUFFIX;
                    IncrementCounter(CategoryName, baseCounterName);
                }
            }
        }

        /// <summary>
        /// Builds the performance counter dictionary key based on the Category and Counter names.
        /// </summary>
        /// <param name="CategoryName"></param>
        /// <param name="CounterName"></param>
        /// <returns></returns>
        private static string GetPerformanceCounterKey(string CategoryName, string CounterName)
        {
            // Example: "Forecasting" plus "Get YCF File Duration" gives "Forecasting_Get YCF File
            // Duration". Names containing "_" could collide.
            return CategoryName + "_" + CounterName;
        }

        /// <summary>
        /// Determines whether the counter type is composite (i.e. also requires the additional Base counter to be set).
        /// </summary>
        /// <param name="CounterType"></param>
        /// <returns></returns>
        private static bool IsCounterTypeComposite(PerformanceCounterType CounterType)
        {
            switch (CounterType)
            {
                // This list must agree with GetBaseCounterType, so that every composite type gets
                // exactly one base counter.
                case PerformanceCounterType.RawFraction:
                case PerformanceCounterType.SampleFraction:
                case PerformanceCounterType.CounterMultiTimer:
                case PerformanceCounterType.CounterMultiTimer100Ns:
                case PerformanceCounterType.CounterMultiTimerInverse:
                case PerformanceCounterType.CounterMultiTimer100NsInverse:
                case PerformanceCounterType.AverageTimer32:
                case PerformanceCounterType.AverageCount64:
                    return true;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Gets the type of the counter's associated Base counter.
        /// </summary>
        /// <param name="counterType">Type of the original counter.</param>
        /// <returns>Type of the original counter's associated Base counter.</returns>
        private static PerformanceCounterType GetBaseCounterType(PerformanceCounterType counterType)
        {
            switch (counterType)
            {
                case PerformanceCounterType.AverageTimer32:
                case PerformanceCounterType.AverageCount64:
                    return PerformanceCounterType.AverageBase;
                case PerformanceCounterType.CounterMultiTimer:
                case PerformanceCounterType.CounterMultiTimer100Ns:
                case PerformanceCounterType.CounterMultiTimerInverse:
                case PerformanceCounterType.CounterMultiTimer100NsInverse:
                    return PerformanceCounterType.CounterMultiBase;
                case PerformanceCounterType.RawFraction:
                    return PerformanceCounterType.RawBase;
                case PerformanceCounterType.SampleFraction:
                    return PerformanceCounterType.SampleBase;
                default:
                    // Only reached for non-composite types, which never request a base.
                    return PerformanceCounterType.AverageBase;
            }
        }
    }
}
