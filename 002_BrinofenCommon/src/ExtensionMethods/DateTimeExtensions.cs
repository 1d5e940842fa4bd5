/*
 * Extension helpers that round DateTime values to minute steps or whole hours and turn them into
 * display strings, day ordinals, millisecond counts since 1970 and quarter-hour numbers. Each
 * method stands alone and reads only its argument.
 */
using System;
using System.Globalization;

namespace Brinofen.Common.ExtensionMethods
{
    public static class DateTimeExtensions
    {
        public enum Rounding
        {
            Forward,
            Back
        }

        /// <summary>
        /// Decimal Math.Round rounds halves to even: with step 15, 10:37 gives 2.47 → 2 → 10:30,
        /// and 10:53 gives 3.53 → 4 → 60 minutes → 11:00; with step 30, 10:15 gives 0.5 → 0 →
        /// 10:00. Seconds are dropped, and a step of 0 throws DivideByZeroException.
        /// </summary>
        public static DateTime RoundToMinute(this DateTime dateTime, int roundToMinute)
        {
            var howManyMinute = Math.Round(((decimal)dateTime.Minute) / ((decimal)roundToMinute));
            return dateTime.Date.AddHours(dateTime.Hour).AddMinutes((int)Math.Round(howManyMinute) * roundToMinute);
        }

        public static DateTime RoundToClosestHour(this DateTime dateTime, Rounding roundDirection)
        {
            var dateFactor = dateTime;

            switch (roundDirection)
            {
                // Any minutes move up to the next hour, but seconds alone do not: 10:00:30 stays
                // 10:00. At 23:10 the 24-hour TimeSpan rolls to 00:00 the next day.
                case Rounding.Forward:
                    if (dateTime.Minute > 0)
                    {
                        dateFactor = dateTime.Date.Add(new TimeSpan(dateTime.Hour + 1, 0, 0));
                    }
                    else
                    {
                        dateFactor = dateTime.Date.Add(new TimeSpan(dateTime.Hour, 0, 0));
                    }
                    break;
                case Rounding.Back:
                    dateFactor = dateTime.Date.Add(new TimeSpan(dateTime.Hour, 0, 0));
                    break;
            }

            return dateFactor;
        }

        public static string GetCustomHourSuffix(this DateTime dateTime, string am, string pm)
        {
            // Any designator other than "am", ignoring case, including an empty one in cultures
            // without AM/PM, yields the pm text.
            return dateTime.ToString("tt").ToLower() == "am" ? am : pm;
        }

        public static string FormatToGeneralFormat(this DateTime? dateTime)
        {
            // "g" is the current culture's short date plus short time; null gives an empty string.
            return dateTime.HasValue ? String.Format("{0:g}", dateTime.Value) : String.Empty;
        }

        public static string FormatToGeneralFormatInvariant(this DateTime? dateTime)
        {
            return dateTime.HasValue ? dateTime.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : String.Empty;
        }

        public static string GetDateSuffix(this DateTime dateTime)
        {
            int day = dateTime.Day;

            // 11, 12 and 13 take "th" before the last-digit rule: 12 gives "12th", 22 gives
            // "22nd".
            if (day % 100 >= 11 && day % 100 <= 13)
                return day + "th";

            switch (day % 10)
            {
                case 1: return day + "st";
                case 2: return day + "nd";
                case 3: return day + "rd";
                default: return day + "th";
            }
        }

        public static long ToJSDateTime(this DateTime dateTime)
        {
            DateTime jan1St1970 = new DateTime(1970, 1, 1);
            // Ticks are 100 ns, so dividing by 10000 gives milliseconds; 1970-01-02 gives
            // 86400000. Kind is ignored, so a local time is not shifted to UTC, and dates before
            // 1970 give negative values.
            return (dateTime.Ticks - jan1St1970.Ticks) / 10000;
        }

        public static double ToDayInterval(this DateTime dateTime)
        {
            // Integer division floors minutes to quarters: 14:50 gives 14 + 3 × 0.25 = 14.75.
            return dateTime.Hour + ((dateTime.Minute / 15) * 0.25);
        }

        public static string ToRoundTripFormat(this DateTime dateTime)
        {
            // "o" is the ISO 8601 round-trip pattern, keeping fractional seconds and Kind.
            return dateTime.ToString("o");
        }
    }
}
