using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Grid.Types
{
    /// <summary>
    /// How the bounds of a range search are applied.
    /// Enclosed: items from start to end, both included. Extended: as Enclosed, plus the nearest
    /// item beyond each bound when the bound itself is not held. ExcludeStart: as Enclosed without
    /// an item equal to the start. The other names are the spellings callers use.
    /// </summary>
    public enum RangeType
    {
        Enclosed = 0,
        Extended = 1,
        ExcludeStart = 2,
        First = 3,
        Observation = 4,
        Native = 5,
        ExactOverlap = 6,
        Fast = 7,
        IncludeStartEnd = Enclosed,
        IncStartIncEnd = Enclosed,
        StartEnd = Enclosed,
        Closed = Enclosed,
        InRange = Enclosed,
        Normal = Enclosed,
        IncStart = Enclosed,
        ClosedOpen = Enclosed,
        IncludeEnd = ExcludeStart,
        OpenClosed = ExcludeStart,
        Intersection = Extended,
    }

    /// <summary>
    /// Something that occupies a number of units (for example pixel rows) in a TreeSetSpan.
    /// </summary>
    public interface ISpannable
    {
        int Span { get; }
    }

    /// <summary>
    /// A pair of values, Start and End. Empty is a distinct range that holds nothing; the default
    /// value is not Empty. A range is normal when Start is not above End.
    /// </summary>
    public struct Range<T> : IEquatable<Range<T>>
    {
        private readonly T mStart;
        private readonly T mEnd;
        private readonly bool mEmpty;

        public static readonly Range<T> Empty = new Range<T>(default(T), default(T), true);

        /// <summary>
        /// The widest range the type can hold: infinities for float and double, MinValue to
        /// MaxValue for the other numeric types and DateTime.
        /// </summary>
        public static readonly Range<T> Infinite = MakeInfinite();

        public Range(T start, T end)
        {
            mStart = start;
            mEnd = end;
            mEmpty = false;
        }

        /// <summary>
        /// A range of one value.
        /// </summary>
        public Range(T value) : this(value, value)
        {
        }

        private Range(T start, T end, bool empty)
        {
            mStart = start;
            mEnd = end;
            mEmpty = empty;
        }

        private static Range<T> MakeInfinite()
        {
            object min = null, max = null;
            Type t = typeof(T);
            if (t == typeof(double)) { min = double.NegativeInfinity; max = double.PositiveInfinity; }
            else if (t == typeof(float)) { min = float.NegativeInfinity; max = float.PositiveInfinity; }
            else if (t == typeof(int)) { min = int.MinValue; max = int.MaxValue; }
            else if (t == typeof(long)) { min = long.MinValue; max = long.MaxValue; }
            else if (t == typeof(decimal)) { min = decimal.MinValue; max = decimal.MaxValue; }
            else if (t == typeof(DateTime)) { min = DateTime.MinValue; max = DateTime.MaxValue; }
            else if (t == typeof(TimeSpan)) { min = TimeSpan.MinValue; max = TimeSpan.MaxValue; }
            if (min == null) return Empty;
            return new Range<T>((T)min, (T)max);
        }

        private static int Compare(T a, T b)
        {
            return Comparer<T>.Default.Compare(a, b);
        }

        public T Start { get { return mStart; } }

        public T End { get { return mEnd; } }

        public bool IsEmpty { get { return mEmpty; } }

        /// <summary>
        /// True when Start is not above End.
        /// </summary>
        public bool IsNormal { get { return Compare(mStart, mEnd) <= 0; } }

        public T Min { get { return IsNormal ? mStart : mEnd; } }

        public T Max { get { return IsNormal ? mEnd : mStart; } }

        /// <summary>
        /// The same range with Start not above End.
        /// </summary>
        public Range<T> Normalized()
        {
            if (mEmpty || IsNormal) return this;
            return new Range<T>(mEnd, mStart);
        }

        /// <summary>
        /// The range with Start and End swapped.
        /// </summary>
        public Range<T> Reversed()
        {
            if (mEmpty) return this;
            return new Range<T>(mEnd, mStart);
        }

        /// <summary>
        /// True when value lies between the bounds (both included), in either order.
        /// </summary>
        public bool Contains(T value)
        {
            if (mEmpty) return false;
            return Compare(value, Min) >= 0 && Compare(value, Max) <= 0;
        }

        /// <summary>
        /// True when the whole of other lies inside this range.
        /// </summary>
        public bool Contains(Range<T> other)
        {
            if (mEmpty || other.mEmpty) return false;
            return Contains(other.mStart) && Contains(other.mEnd);
        }

        /// <summary>
        /// True when the two ranges share at least one value.
        /// </summary>
        public bool Intersects(Range<T> other)
        {
            if (mEmpty || other.mEmpty) return false;
            return Compare(Min, other.Max) <= 0 && Compare(other.Min, Max) <= 0;
        }

        /// <summary>
        /// The smallest normal range that holds this range and value.
        /// </summary>
        public Range<T> Expanded(T value)
        {
            if (mEmpty) return new Range<T>(value, value);
            T min = Min, max = Max;
            if (Compare(value, min) < 0) min = value;
            if (Compare(value, max) > 0) max = value;
            return new Range<T>(min, max);
        }

        /// <summary>
        /// The smallest normal range that holds both ranges.
        /// </summary>
        public Range<T> Expanded(Range<T> other)
        {
            if (other.mEmpty) return mEmpty ? this : Normalized();
            if (mEmpty) return other.Normalized();
            return Expanded(other.mStart).Expanded(other.mEnd);
        }

        /// <summary>
        /// The part of this range that also lies in other (normal), or Empty when they do not meet.
        /// </summary>
        public Range<T> Condensed(Range<T> other)
        {
            if (!Intersects(other)) return Empty;
            T min = Compare(Min, other.Min) >= 0 ? Min : other.Min;
            T max = Compare(Max, other.Max) <= 0 ? Max : other.Max;
            return new Range<T>(min, max);
        }

        public bool Equals(Range<T> other)
        {
            if (mEmpty || other.mEmpty) return mEmpty == other.mEmpty;
            return EqualityComparer<T>.Default.Equals(mStart, other.mStart) &&
                   EqualityComparer<T>.Default.Equals(mEnd, other.mEnd);
        }

        public override bool Equals(object obj)
        {
            return obj is Range<T> && Equals((Range<T>)obj);
        }

        public override int GetHashCode()
        {
            if (mEmpty) return 0;
            int h1 = mStart == null ? 0 : mStart.GetHashCode();
            int h2 = mEnd == null ? 0 : mEnd.GetHashCode();
            return (h1 * 397) ^ h2;
        }

        public static bool operator ==(Range<T> a, Range<T> b) { return a.Equals(b); }

        public static bool operator !=(Range<T> a, Range<T> b) { return !a.Equals(b); }

        public override string ToString()
        {
            if (mEmpty) return "[Empty]";
            return string.Format("[{0}, {1}]", mStart, mEnd);
        }
    }

    /// <summary>
    /// Helpers for Range&lt;T&gt;: construction and the length (End - Start) of numeric and time ranges.
    /// </summary>
    public static class Range
    {
        public static Range<T> Of<T>(T start, T end)
        {
            return new Range<T>(start, end);
        }

        public static int Diff(this Range<int> r) { return r.End - r.Start; }

        public static long Diff(this Range<long> r) { return r.End - r.Start; }

        public static float Diff(this Range<float> r) { return r.End - r.Start; }

        public static double Diff(this Range<double> r) { return r.End - r.Start; }

        public static decimal Diff(this Range<decimal> r) { return r.End - r.Start; }

        public static TimeSpan Diff(this Range<DateTime> r) { return r.End - r.Start; }

        /// <summary>
        /// The gap between two ranges; 0 when they meet.
        /// </summary>
        public static int Separation(Range<int> a, Range<int> b)
        {
            a = a.Normalized(); b = b.Normalized();
            if (a.Intersects(b)) return 0;
            return a.End < b.Start ? b.Start - a.End : a.Start - b.End;
        }

        public static float Separation(Range<float> a, Range<float> b)
        {
            a = a.Normalized(); b = b.Normalized();
            if (a.Intersects(b)) return 0;
            return a.End < b.Start ? b.Start - a.End : a.Start - b.End;
        }

        public static double Separation(Range<double> a, Range<double> b)
        {
            a = a.Normalized(); b = b.Normalized();
            if (a.Intersects(b)) return 0;
            return a.End < b.Start ? b.Start - a.End : a.Start - b.End;
        }
    }

    /// <summary>
    /// An IComparer over a Comparison delegate; also a non-generic IComparer for items of T.
    /// </summary>
    public sealed class ComparisionComparer<T> : IComparer<T>, System.Collections.IComparer
    {
        private readonly Comparison<T> mComparison;

        public ComparisionComparer(Comparison<T> comparison)
        {
            mComparison = comparison;
        }

        public int Compare(T x, T y)
        {
            return mComparison(x, y);
        }

        int System.Collections.IComparer.Compare(object x, object y)
        {
            return mComparison((T)x, (T)y);
        }
    }

    /// <summary>
    /// Reverses another comparer's order.
    /// </summary>
    public sealed class ReverseComparer<T> : IComparer<T>, System.Collections.IComparer
    {
        private readonly IComparer<T> mComparer;

        public ReverseComparer(IComparer<T> comparer)
        {
            mComparer = comparer;
        }

        public int Compare(T x, T y)
        {
            return mComparer.Compare(y, x);
        }

        int System.Collections.IComparer.Compare(object x, object y)
        {
            if (mComparer is System.Collections.IComparer c) return c.Compare(y, x);
            return mComparer.Compare((T)y, (T)x);
        }
    }
}
