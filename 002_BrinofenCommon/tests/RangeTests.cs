/*
 * Exercises the Range, DateTimeRange, TimeRange and RangeCollection utilities. Tagged overrides
 * Merge and CanJoin so each range carries a label. Show prints a collection as "[start,end]tag"
 * tokens, making visible where ranges were split, merged or joined.
 */
using System;
using System.Linq;
using Brinofen.Common.Utils;
using Xunit;
using Opt = Brinofen.Common.Utils.Range<int>.RangeOption;

namespace Brinofen.Common.Tests
{
    public class RangeTests
    {
        public class Tagged : Range<int>
        {
            public string Tag;
            public Tagged(int start, int end, string tag) : base(start, end) { Tag = tag; }
            /// <summary>
            /// The merged piece takes the incoming range's bounds and joins the tags as
            /// "this+other", so an overlap prints as "old+new".
            /// </summary>
            public override Range<int> Merge(Range<int> i) { return new Tagged(i.Start, i.End, Tag + "+" + ((Tagged)i).Tag); }
            /// <summary>
            /// Ranges join only when their tags are equal. The compact test relies on this to join
            /// the two "x" pieces but not "y".
            /// </summary>
            public override bool CanJoin(Range<int> i) { return Tag == ((Tagged)i).Tag; }
        }

        private static string Show(RangeCollection<int> c)
        {
            // A range that is not Tagged prints with an empty tag.
            return string.Join(" ", c.Ranges.Select(r => string.Format("[{0},{1}]{2}", r.Start, r.End, (r as Tagged)?.Tag)));
        }

        [Fact]
        public void DateTimeRange_lists_the_days_and_intervals_it_covers()
        {
            // The 10:00 start time does not stop January 1 from being listed, and the end date
            // January 3 is included.
            var days = new DateTimeRange(new DateTime(2020, 1, 1, 10, 0, 0), new DateTime(2020, 1, 3)).ToDateList();
            Assert.Equal(new[] { 1, 2, 3 }, days.Select(d => d.Day));
            var hour = new DateTimeRange(new DateTime(2020, 1, 1, 9, 0, 0), new DateTime(2020, 1, 1, 10, 0, 0));
            // 09:00 to 10:00 in 15-minute steps gives minutes 0, 15, 30 and 45; 10:00 itself is
            // not listed.
            Assert.Equal(new[] { 0, 15, 30, 45 }, hour.ToDateListIntervals(TimeSpan.FromMinutes(15)).Select(d => d.Minute));
            Assert.Equal(60, hour.Minutes);
            // An end after midnight is counted from the start day: 22:00 to 02:00 next day gives
            // 24 + 2 = 26 hours.
            Assert.Equal(TimeSpan.FromHours(26), new TimeRange(new DateTime(2020, 1, 1, 22, 0, 0), new DateTime(2020, 1, 2, 2, 0, 0)).End);
        }

        [Theory]
        [InlineData(5, Opt.Default, true)]
        [InlineData(5, Opt.EndExclusive, false)]
        [InlineData(1, Opt.EndExclusive, true)]
        [InlineData(1, Opt.Strict, false)]
        public void IsInRange_follows_the_option(int value, Opt option, bool expected)
        {
            // For [1,5], Default includes 5, EndExclusive drops 5 but keeps 1, and Strict drops 1.
            Assert.Equal(expected, new Range<int>(1, 5).IsInRange(value, option));
        }

        [Fact]
        public void Intersect_counts_touching_ends_only_under_Default()
        {
            var a = new Range<int>(1, 3);
            // Ranges that only touch at 3 give [3,3] under Default, and null under Strict or
            // EndExclusive.
            Assert.Equal(new Range<int>(3, 3), a.GetIntersect(new Range<int>(3, 5)));
            Assert.Null(a.GetIntersect(new Range<int>(3, 5), Opt.Strict));
            Assert.Null(a.GetIntersect(new Range<int>(3, 5), Opt.EndExclusive));
            Assert.Null(a.GetIntersect(new Range<int>(4, 5)));
            // A real overlap gives [3,5] even under Strict.
            Assert.Equal(new Range<int>(3, 5), new Range<int>(1, 5).GetIntersect(new Range<int>(3, 8), Opt.Strict));
            // Under EndExclusive, [2,5] is not inside [1,5] because the shared end 5 is excluded.
            Assert.False(new Range<int>(1, 5).Contains(new Range<int>(2, 5), Opt.EndExclusive));
        }

        [Fact]
        public void Add_splits_an_existing_range_around_the_new_one()
        {
            var c = new RangeCollection<int>(new Tagged(0, 10, "old"), Opt.EndExclusive);
            c.Add(new Tagged(3, 5, "new"));
            // [0,10] is cut at 3 and 5, and only the middle piece merges with the new range.
            Assert.Equal("[0,3]old [3,5]old+new [5,10]old", Show(c));
        }

        [Theory]
        [InlineData(Opt.Default)]
        [InlineData(Opt.EndExclusive)]
        public void Add_handles_touching_and_several_overlapped_ranges(Opt option)
        {
            var c = new RangeCollection<int>(option);
            c.Add(new Tagged(2, 4, "a"));
            c.Add(new Tagged(4, 6, "b"));
            c.Add(new Tagged(8, 9, "c"));
            Assert.Equal("[2,4]a [4,6]b [8,9]c", Show(c));
            c.Add(new Tagged(0, 10, "n"));
            // Adding [0,10] over a, b and c merges each overlap ("a+n", "b+n", "c+n") and fills
            // the gaps 0–2, 6–8 and 9–10 with "n" alone.
            Assert.Equal("[0,2]n [2,4]a+n [4,6]b+n [6,8]n [8,9]c+n [9,10]n", Show(c));
        }

        [Fact]
        public void AutoCompact_joins_adjacent_ranges_that_agree()
        {
            var c = new RangeCollection<int>(Opt.EndExclusive);
            c.Add(new Tagged(0, 5, "x"));
            c.Add(new Tagged(5, 10, "x"));
            c.Add(new Tagged(10, 12, "y"));
            // Turning AutoCompact on joins [0,5]x and [5,10]x into [0,10]x. The "y" piece stays
            // apart and End remains 12.
            c.AutoCompact = true;
            Assert.Equal("[0,10]x [10,12]y", Show(c));
            Assert.Equal(12, c.End);
        }
    }
}
