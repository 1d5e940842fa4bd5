/*
 * A TimeSpan range with parsing constructors, construction from two DateTimes, intersects that
 * return the TimeRange type, duration helpers and ordering by Start. BaseDate is a settable date
 * that the methods here never read.
 */
using System;

namespace Brinofen.Common.Utils
{
    [Serializable]
    public class TimeRange : Range<TimeSpan>, IComparable<TimeRange>
    {
        public TimeRange() { }

        public TimeRange(TimeSpan start, TimeSpan end)
            : base(start, end) { }

        public TimeRange(string start, string end)
            : base(TimeSpan.Parse(start), TimeSpan.Parse(end)) { }

        public TimeRange(Range<TimeSpan> initialiseFrom)
            : base(initialiseFrom) { }

        /// <summary>
        /// End is Start plus the elapsed time, so crossing midnight gives End beyond one day
        /// instead of wrapping: 22:00 to 02:00 the next day gives 22:00 to 1.02:00. BaseDate is not
        /// set.
        /// </summary>
        public TimeRange(DateTime start, DateTime end)
        {
            Start = start.TimeOfDay;
            End = start.TimeOfDay + (end - start);
        }
        public DateTime? BaseDate { get; set; }

        /// <summary>
        /// Hides the base method; an argument that is a plain Range&lt;TimeSpan&gt; reaches the
        /// base version instead.
        /// </summary>
        public new TimeRange GetIntersect(TimeRange other)
        {
            var intersection = base.GetIntersect(other);
            if (intersection == null) return null;
            return new TimeRange(intersection.Start, intersection.End);
        }

        public new TimeRange GetIntersect(TimeRange other, Range<TimeSpan>.RangeOption option)
        {
            var intersection = base.GetIntersect(other, option);
            if (intersection == null) return null;

            return new TimeRange(intersection.Start, intersection.End);
        }
        /// <summary>
        /// Finds the difference of the range
        /// </summary>
        /// <returns>The time represented in the difference</returns>
        public TimeSpan Difference()
        {
            // Negative when End is before Start, and so are Minutes and Hours.
            return End - Start;
        }

        public double Minutes
        {
            get { return Difference().TotalMinutes; }
        }

        public double Hours
        {
            get { return Difference().TotalHours; }
        }

        public int CompareTo(TimeRange other)
        {
            return Start.CompareTo(other.Start);
        }
    }
}
