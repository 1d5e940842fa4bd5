/*
 * Converts hour counts held as decimal fractions, such as 1.5 for an hour and a half, into h:mm
 * text, TimeSpan values and quarter-hour steps. Most methods format the value with "0.00" in the
 * current culture and split the text on '.', so the minutes come from the two digits after the
 * point, read as hundredths of an hour.
 */
using System;

namespace Brinofen.Common.ExtensionMethods
{
    public static class DoubleExtensions
    {
        public static string FormatToFractionalHours(this double value)
        {
            return String.Format("{0:0.00}", value);
        }

        public static string FormatToTimeString(this double currentValue)
        {
            // Example: 1.75 → "1.75" → 75/100×60 = 45 → "1:45"; 1.33 gives 19.8, cut to "1:19";
            // 1.999 formats as "2.00" → "2:00".
            var currentHours = currentValue.ToString("0.00");
            var currentHoursSplitBefore = currentHours.Split('.');
            var currentHoursSplitAfter = Convert.ToDouble(currentHoursSplitBefore[1])/100*60;
            var currentHoursSplitAfterMinute = (int) currentHoursSplitAfter;
            
            return currentHoursSplitBefore[0] + ":" + currentHoursSplitAfterMinute.ToString("00");
        }

        public static string FormatToTimeString(this decimal currentValue)
        {
            var currentHours = currentValue.ToString("0.00");
            var currentHoursSplitBefore = currentHours.Split('.');
            var currentHoursSplitAfter = Convert.ToDouble(currentHoursSplitBefore[1]) / 100 * 60;
            var currentHoursSplitAfterMinute = (int)currentHoursSplitAfter;

            return currentHoursSplitBefore[0] + ":" + currentHoursSplitAfterMinute.ToString("00");
        }

        public static TimeSpan ToTimeSpan(this double currentValue)
        {
            var currentHours = currentValue.ToString("0.00");
            var currentHoursSplitBefore = currentHours.Split('.');
            var currentHoursSplitAfter = Convert.ToDouble(currentHoursSplitBefore[1]) / 100 * 60;
            var currentHoursSplitAfterMinute = (int) currentHoursSplitAfter;

            // Minutes take the value's sign so they match the hours: -1.5 gives TimeSpan(-1, -30,
            // 0). For -0.5 the hour text "-0" becomes 0, and the negative minutes still give
            // -0:30.
            return new TimeSpan(Convert.ToInt16(currentHoursSplitBefore[0]), currentValue < 0 ? -currentHoursSplitAfterMinute : currentHoursSplitAfterMinute, 0);
        }

        public static decimal RoundToDecimal(this double currentValue)
        {
            // Rounds halves to even, so 2.345 gives 2.34.
            return Math.Round(Convert.ToDecimal(currentValue), 2);
        }

        public static double RoundToQuarterHour(this double hours)
        {
            var currentHours = hours.ToString("0.00");
            var currentHoursSplitBefore = currentHours.Split('.');
            var currentHoursSplitAfter = Convert.ToDouble(currentHoursSplitBefore[1]);

            // Example: 1.40 → 40 × 0.6 = 24 minutes; remainder 9 is not below 6, so add 6 → 30 →
            // 0.5 → 1.5. For 1.10, 6 minutes has remainder 6 below 9, so it drops to 0 → 1.0.
            // Minutes take the sign of the input.
            currentHoursSplitAfter *= 0.6;
            currentHoursSplitAfter += currentHoursSplitAfter%15 < (15 - (currentHoursSplitAfter%15)) ? -(currentHoursSplitAfter%15) : 15 - (currentHoursSplitAfter%15);
            currentHoursSplitAfter /= 60;

            return Convert.ToDouble(currentHoursSplitBefore[0]) + (hours < 0 ? -currentHoursSplitAfter : currentHoursSplitAfter);
        }
    }

}
