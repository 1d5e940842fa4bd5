/*
 * Holds ranges in a SortedList keyed by Start. Add replaces any overlap: it keeps the parts of
 * existing ranges that lie outside the new range, puts Merge results in the overlapped parts and
 * fills the gaps from the new range. Compact joins runs of adjacent ranges that CanJoin accepts,
 * and AutoCompact runs it after every Add. The range option decides whether touching ranges
 * overlap.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Brinofen.Common.Utils
{
    public class RangeCollection<T> where T : System.IComparable<T>
    {
        /// <summary>
        /// Keyed by Start, so two ranges can't share a start; SortedList.Add throws
        /// ArgumentException on a duplicate key.
        /// </summary>
        private readonly SortedList<T, Range<T>> _ranges;
        private bool _autoCompact;
        private Range<T>.RangeOption _rangeOption;

        public RangeCollection(Range<T>.RangeOption rangeOption)
        {
            _ranges = new SortedList<T, Range<T>>();
            _rangeOption = rangeOption;
        }

        public RangeCollection(Range<T> range, Range<T>.RangeOption rangeOption) : this(rangeOption)
        {
            if (range.End.CompareTo(range.Start) < 0)
                throw new InvalidDataException();

            _ranges.Add(range.Start, range);
        }

        //Need to be accessible to DateTimeRangeCollection
        internal RangeCollection(IEnumerable<Range<T>> ranges, Range<T>.RangeOption rangeOption)
            : this(rangeOption)
        {
            // Unlike the public constructor, this checks neither order nor overlap; only a
            // duplicate Start throws.
            foreach (Range<T> range in ranges)
            {
                _ranges.Add(range.Start, range);
            }
        }

        public IEnumerable<Range<T>> Ranges
        {
            // A copied array in start order, so a later Add does not disturb callers enumerating
            // it, but the range objects themselves are shared.
            get { return _ranges.Values.ToArray(); }
        }

        public bool AutoCompact
        {
            get { return _autoCompact; }

            set
            {
                // Turning it on compacts at once; turning it off leaves the current ranges as they
                // are.
                if (value != _autoCompact)
                {
                    _autoCompact = value;

                    // retrigger compaction
                    if (value)
                        Compact();
                }
            }
        }

        public T Start
        {
            get { return _ranges.Count == 0 ? default(T) : _ranges.Values.First().Start; }
        }

        public T End
        {
            // The End of the range with the greatest Start, which is the greatest end only while
            // no ranges overlap.
            get { return _ranges.Count == 0 ? default(T) : _ranges.Values.Last().End; }
        }

        public void Add(Range<T> range)
        {
            // Ranges that only touch are excluded even under Default. The overlapped ranges are
            // removed before the new pieces go in, because a kept part can share its Start key
            // with the range it came from.
            var intersections = _ranges.Values.Where(x => x.Intersects(range, _rangeOption) && !x.IsAdjacent(range)).ToList();

            var newPieces = new List<Range<T>>();
            var from = range.Start;

            // Example: existing [1,3] and [5,7], new [2,9]. The first overlap gives [1,2] and
            // [2,3]. The second gives the gap [3,5], the overlap [5,7] and, being last, the tail
            // [7,9].
            if (intersections.Count > 0)
            {
                foreach (var intersect in intersections)
                {
                    var intersectRange = range.GetIntersect(intersect, _rangeOption); //Get intersect
                    if (intersect.Start.CompareTo(range.Start) < 0)
                        newPieces.Add(intersect.Clone(intersect.Start, intersectRange.Start));
                    else if (from.CompareTo(intersect.Start) < 0)
                        newPieces.Add(range.Clone(from, intersectRange.Start));

                    // The overlap piece comes from the new range by default, through Merge.
                    newPieces.Add(intersect.Merge(intersectRange));

                    // Whichever range runs past the overlap keeps its tail; the new range's tail
                    // is added after the last overlap, its gaps before each next one.
                    if (intersect.End.CompareTo(range.End) > 0)
                        newPieces.Add(intersect.Clone(range.End, intersect.End));
                    else if (range.End.CompareTo(intersect.End) > 0 && ReferenceEquals(intersect, intersections.Last()))
                        newPieces.Add(range.Clone(intersect.End, range.End));
                    // Moves from to the end of this overlap so that the next gap starts there.
                    from = intersect.End;
                }
            }
            else
                newPieces.Add(range);

            // clean intersections
            foreach (var rem in intersections) _ranges.Remove(rem.Start);

            // add merge'd pieces
            foreach (var add in newPieces)
                _ranges.Add(add.Start, add);

            // run compact, if enabled
            if (AutoCompact) Compact();
        }

        /// <summary>
        /// Gets the range containing a specified point and of a specified type 
        /// or the nearest range after this range
        /// </summary>
        /// <typeparam name="TRange"></typeparam>
        /// <param name="point"></param>
        /// <returns></returns>
        public Range<T> GetRangeOfTypeContainingOrAfter<TRange>(T point)
        {
            // Because ranges are sorted by Start, this is the first range of runtime type TRange
            // that contains point under the option or starts after it; null if none.
            return _ranges.Values.FirstOrDefault(x => x is TRange && (x.IsInRange(point, _rangeOption) || (x.Start.CompareTo(point) > 0)));
        }

        /// <summary>
        /// Groups consecutive sorted ranges in one pass. A range joins the open group when the
        /// group's last member accepts it through CanJoin and touches it. The list is then rebuilt
        /// with one range per group.
        /// </summary>
        public void Compact()
        {
            List<List<Range<T>>> joinLists = new List<List<Range<T>>>();
            List<Range<T>> membersOfJoiningList = null;

            foreach (var range in _ranges.Values)
            {
                Range<T> lastRange = (membersOfJoiningList == null) ? null : membersOfJoiningList.Last();

                if (membersOfJoiningList == null ||
                    !lastRange.CanJoin(range) ||
                    !lastRange.IsAdjacent(range))
                {
                    membersOfJoiningList = new List<Range<T>>();
                    membersOfJoiningList.Add(range);
                    joinLists.Add(membersOfJoiningList);
                }
                else
                {
                    membersOfJoiningList.Add(range);
                }
            }

            _ranges.Clear();

            foreach (List<Range<T>> rangeList in joinLists)
            {
                // Each group holds at least one range. The joined range is a clone of its first
                // member stretched to the last member's End.
                Range<T> theCompactedRange = Join(rangeList);
                _ranges.Add(theCompactedRange.Start, theCompactedRange);
            }
        }

        private static Range<T> Join(IEnumerable<Range<T>> ranges)
        {
            T start = ranges.First().Start;
            T end = ranges.Last().End;

            return ranges.First().Clone(start, end);
        }
    }
}
