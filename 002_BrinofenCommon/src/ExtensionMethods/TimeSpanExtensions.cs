/*
 * Formats a TimeSpan as signed hours and minutes, and totals a sequence of TimeSpans.
 */
using System;
using System.Collections.Generic;

namespace Brinofen.Common.ExtensionMethods
{
    public static class TimeSpanExtensions
    {
        public static string ToHourMinuteString(this TimeSpan timeSpan)
        {
            string sign = "";
            // Negative spans are made positive and prefixed with "-".
            if (timeSpan < new TimeSpan(0, 0, 0))
            {
                timeSpan = timeSpan.Duration();
                sign = "-";
            }
            // Days fold into hours, so 1 day 2:05 gives "26:05"; seconds are dropped.
            int totalHoursFactor = timeSpan.Days*24 + timeSpan.Hours;
            return sign + totalHoursFactor.ToString() + ":" + timeSpan.Minutes.ToString("00");
        }

        public static TimeSpan Sum(this IEnumerable<TimeSpan> source)
        {
            // A null source counts as empty; a total past TimeSpan.MaxValue throws
            // OverflowException.
            if (source == null)
            {
                return TimeSpan.Zero;
            }

            var result = new TimeSpan();
            foreach (var t in source)
            {
                result += t;
            }
            return result;
        }
    }
}
