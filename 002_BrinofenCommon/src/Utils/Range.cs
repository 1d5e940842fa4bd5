/*
 * Generic interval between Start and End over any IComparable type. It offers value equality,
 * membership under three boundary rules, intersection, containment and adjacency. Clone builds
 * derived pieces by copying the object memberwise, so a subclass keeps its type and extra fields,
 * and then calls the DeepCloneCopy hook. Merge and CanJoin give subclasses a say in how
 * RangeCollection splits and joins ranges. Nothing enforces Start <= End.
 */
using System;

namespace Brinofen.Common.Utils
{
    [Serializable]
    public class Range<T> where T : IComparable<T>
    {
        public T End { get; set; }
        public T Start { get; set; }

        public Range() { }

        public Range(T start, T end)
        {
            Start = start;
            End = end;
        }

        public Range(Range<T> initialiseFrom)
        {
            Start = initialiseFrom.Start;
            End = initialiseFrom.End;
        }

        /// <summary>
        /// ReferenceEquals is used because == would call this operator again. Equality compares
        /// both ends with CompareTo and ignores the runtime type.
        /// </summary>
        public static bool operator ==(Range<T> first, Range<T> second)
        {
            if (ReferenceEquals(first, null) && ReferenceEquals(second, null)) return true;
            if (ReferenceEquals(first, null) || ReferenceEquals(second, null)) return false;

            return first.Start.CompareTo(second.Start) == 0 &&
                   first.End.CompareTo(second.End) == 0;
        }

        public static bool operator !=(Range<T> first, Range<T> second)
        {
            return !(first == second);
        }

        public override bool Equals(object obj)
        {
            var range = obj as Range<T>;
            return range != null && this == range;
        }

        /// <summary>
        /// Combines both ends so that equal ranges hash alike, as long as T's Equals agrees with
        /// its CompareTo.
        /// </summary>
        public override int GetHashCode()
        {
            return (End.GetHashCode()*397) ^ Start.GetHashCode();
        }

        /// <summary>
        /// Default includes both ends, Strict excludes both, and EndExclusive includes Start but
        /// not End.
        /// </summary>
        public enum RangeOption
        {
            Default,
            Strict,
            EndExclusive
        }

        public bool IsInRange(T valueToCheck)
        {
            return IsInRange(valueToCheck, RangeOption.Default);
        }

        /// <summary>
        ///     Whether the value is within the Range.
        /// </summary>
        /// <param name="valueToCheck">Value to check.</param>
        /// <param name="endInclusive">Whether the value of the End property should be included as valid value.</param>
        /// <returns>true if the valueToCheck is inclusive or between the values of the Start and End properties; otherwise, false.</returns>
        public bool IsInRange(T valueToCheck, bool endInclusive)
        {
            return IsInRange(valueToCheck, endInclusive ? RangeOption.Default : RangeOption.EndExclusive);
        }

        /// <summary>
        /// Any other option value returns false.
        /// </summary>
        public bool IsInRange(T valueToCheck, RangeOption option)
        {
            switch (option)
            {
                case RangeOption.Default:
                    return valueToCheck.CompareTo(Start) >= 0 && valueToCheck.CompareTo(End) <= 0;
                case RangeOption.Strict:
                    return valueToCheck.CompareTo(Start) > 0 && valueToCheck.CompareTo(End) < 0;
                case RangeOption.EndExclusive:
                    return valueToCheck.CompareTo(Start) >= 0 && valueToCheck.CompareTo(End) < 0;
                default:
                    return false;
            }
        }

        public Range<T> GetIntersect(Range<T> other)
        {
            return GetIntersect(other, RangeOption.Default);
        }

        /// <summary>
        /// The first test rejects only ranges with a gap between them. Under Strict and
        /// EndExclusive, ranges that merely touch are rejected too: [1,5] with [5,9] gives [5,5]
        /// under Default and null under the others. An undefined option throws here, where
        /// IsInRange returns false.
        /// </summary>
        public Range<T> GetIntersect(Range<T> other, RangeOption option)
        {
            if (other.End.CompareTo(Start) < 0 || other.Start.CompareTo(End) > 0) return null;// no intersection

            switch (option)
            {
                case RangeOption.Default:
                    break;//intersection

                case RangeOption.Strict:
                case RangeOption.EndExclusive:
                    if (End.CompareTo(other.Start) == 0 || other.End.CompareTo(Start) == 0) 
                        return null;
                    break;

                default:
                    throw new NotImplementedException();
            }

            // The overlap runs from the later start to the earlier end, and it is cloned from this
            // range, not from other.
            T start = Start.CompareTo(other.Start) > 0 ? Start : other.Start; // which starts last
            T end = End.CompareTo(other.End) < 0 ? End : other.End; // which ends first

            return Clone(start, end);
        }

        public bool Intersects(Range<T> other)
        {
            return GetIntersect(other) != null;
        }

        public bool Intersects(Range<T> other, RangeOption option)
        {
            return GetIntersect(other, option) != null;
        }

        public bool Contains(Range<T> other, RangeOption option)
        {
            // Both ends of other are tested with the same option. Under EndExclusive, [1,5] does
            // not contain [2,5], and under Strict it does not contain [1,3].
            return IsInRange(other.Start, option) && IsInRange(other.End, option);
        }

        public bool Contains(Range<T> other)
        {
            return Contains(other, RangeOption.Default);
        }

        public bool IsAdjacent(Range<T> other)
        {
            // Touching at either end counts, whichever range comes first.
            return Start.CompareTo(other.End) == 0 || other.Start.CompareTo(this.End) == 0;
        }

        /// <summary>
        /// Clone calls this with the new copy after its ends are set; override it to duplicate
        /// reference fields that MemberwiseClone would share.
        /// </summary>
        public virtual void DeepCloneCopy(Range<T> clone) { }

        /// <summary>
        /// RangeCollection.Add calls this on the existing range with the overlap cut from the new
        /// range. Returning i lets the new range's type and fields win over the overlapped part.
        /// </summary>
        public virtual Range<T> Merge(Range<T> i)
        {
            return i;
        }

        internal Range<T> Clone(T start, T end)
        {
            var tmp = (Range<T>)this.MemberwiseClone();
            tmp.Start = start;
            tmp.End = end;
            DeepCloneCopy(tmp);
            return tmp;
        }
        /// <summary>
        /// Returning false means Compact never joins base ranges.
        /// </summary>
        public virtual bool CanJoin(Range<T> i)
        {
            return false;
        }
    }
}
