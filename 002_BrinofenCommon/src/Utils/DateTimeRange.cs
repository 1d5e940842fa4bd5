/*
 * A DateTime range that adds parsing constructors, day-by-day and interval enumeration, duration
 * helpers, an intersect that returns the DateTime type, and ordering by Start.
 */
using System;
using System.Collections.Generic;

namespace Brinofen.Common.Utils
{
    [Serializable]
    public class DateTimeRange : Range<DateTime>, IComparable<DateTimeRange>
    {
        public DateTimeRange() { }

        public DateTimeRange(DateTime start, DateTime end)
            : base(start, end) { }

        public DateTimeRange(string start, string end)
            : base(DateTime.Parse(start), DateTime.Parse(end)) { }

        public DateTimeRange(Range<DateTime> initialiseFrom)
            : base(initialiseFrom) { }

        public TimeSpan Difference()
        {
            return End.Subtract(Start);
        }

        public List<DateTime> ToDateList()
        {
            return ToDateList(TimeSpan.FromDays(1));
        }

        /// <summary>
        /// Starts at the midnight of Start and includes End. Each value is cut to its date, so a
        /// step shorter than a day repeats dates. For example, 3 Jan 15:00 to 5 Jan 00:00 with a
        /// one-day step gives 3, 4 and 5 Jan.
        /// </summary>
        public List<DateTime> ToDateList(TimeSpan splitInto)
        {
            DateTime dateToLoop = this.Start.Date;
            var dates = new List<DateTime>();

            while (dateToLoop <= End)
            {
                dates.Add(dateToLoop.Date);
                dateToLoop = dateToLoop.Add(splitInto);
            }

            return dates;
        }

        /// <summary>
        /// Keeps Start's time of day and excludes End. For example, 09:00 to 10:00 with a 30-minute
        /// step gives 09:00 and 09:30.
        /// </summary>
        public List<DateTime> ToDateListIntervals(TimeSpan splitInto)
        {
            DateTime dateToLoop = this.Start;
            var dates = new List<DateTime>();

            while (dateToLoop < End)
            {
                dates.Add(dateToLoop);
                dateToLoop = dateToLoop.Add(splitInto);
            }

            return dates;
        }

        /// <summary>
        /// Hides the base method instead of overriding it, so a call made through a
        /// Range&lt;DateTime&gt; reference gets the base result. Uses the inclusive default option.
        /// </summary>
        public new DateTimeRange GetIntersect(Range<DateTime> other)
        {
            var intersection = base.GetIntersect(other);
            if (intersection == null) return null;

            return new DateTimeRange(intersection.Start, intersection.End);
        }

        public override string ToString()
        {
            return String.Format("[DateRange] {0:g} - {1:g}", Start, End);
        }

        public string ToString(string format)
        {
            return String.Format(format, Start, End);
        }

        /// <summary>
        /// Orders by Start only; two ranges with the same Start compare equal whatever their End.
        /// </summary>
        public int CompareTo(DateTimeRange other)
        {
            return Start.CompareTo(other.Start);
        }

        public double Minutes
        {
            get { return (End - Start).TotalMinutes; }
        }
    }
}
