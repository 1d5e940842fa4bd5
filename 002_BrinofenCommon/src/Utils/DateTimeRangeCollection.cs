/*
 * A DateTime range collection whose option is always EndExclusive, so two ranges that only touch
 * at an end are not treated as overlapping when one is added.
 */
using System.Collections.Generic;

namespace Brinofen.Common.Utils
{
    public class DateTimeRangeCollection : RangeCollection<System.DateTime>
    {
        public DateTimeRangeCollection()
            : base(Range<System.DateTime>.RangeOption.EndExclusive)
        {
        }

        public DateTimeRangeCollection(DateTimeRange range)
            : base(range, Range<System.DateTime>.RangeOption.EndExclusive)
        {
        }

        internal DateTimeRangeCollection(IEnumerable<DateTimeRange> ranges)
            : base(ranges, Range<System.DateTime>.RangeOption.EndExclusive)
        {
        }
    }
}
