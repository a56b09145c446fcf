using System;
using System.Collections;
using System.Collections.Generic;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// An ordered set: items kept sorted by the comparer, found by index or by key (a key is
    /// compared with an item through the comparer's non-generic IComparer, as DataPointComparer
    /// compares a DateTime with a data point). Adding an item equal to one held replaces it.
    /// </summary>
    public class TreeSet<T> : ICollection<T>
    {
        private readonly List<T> mItems = new List<T>();
        private readonly IComparer<T> mComparer;
        private readonly IComparer mKeyComparer;

        public TreeSet() : this(Comparer<T>.Default)
        {
        }

        public TreeSet(SortDirection direction)
            : this(direction == SortDirection.Descending
                       ? (IComparer<T>)new DescendingComparer(Comparer<T>.Default)
                       : Comparer<T>.Default)
        {
        }

        public TreeSet(IComparer<T> comparer)
        {
            mComparer = comparer ?? Comparer<T>.Default;
            mKeyComparer = mComparer as IComparer;
        }

        private sealed class DescendingComparer : IComparer<T>, IComparer
        {
            private readonly IComparer<T> mInner;
            public DescendingComparer(IComparer<T> inner) { mInner = inner; }
            public int Compare(T x, T y) { return mInner.Compare(y, x); }
            public int Compare(object x, object y) { return mInner.Compare((T)y, (T)x); }
        }

        public IComparer<T> Comparer { get { return mComparer; } }

        public int Count { get { return mItems.Count; } }

        public bool IsReadOnly { get { return false; } }

        public T this[int index] { get { return mItems[index]; } }

        private int KeyCompare<TKey>(TKey key, T item)
        {
            if (key is T)
                return mComparer.Compare((T)(object)key, item);
            if (mKeyComparer == null)
                throw new InvalidOperationException("The TreeSet's comparer must implement IComparer to find items by key.");
            return mKeyComparer.Compare(key, item);
        }

        /// <summary>
        /// Index of the first item not less than the key.
        /// </summary>
        private int LowerBound<TKey>(TKey key)
        {
            int lo = 0, hi = mItems.Count;
            while (lo < hi)
            {
                int mid = (lo + hi) / 2;
                if (KeyCompare(key, mItems[mid]) > 0) lo = mid + 1;
                else hi = mid;
            }
            return lo;
        }

        /// <summary>
        /// Index of the first item greater than the key.
        /// </summary>
        private int UpperBound<TKey>(TKey key)
        {
            int lo = 0, hi = mItems.Count;
            while (lo < hi)
            {
                int mid = (lo + hi) / 2;
                if (KeyCompare(key, mItems[mid]) >= 0) lo = mid + 1;
                else hi = mid;
            }
            return lo;
        }

        public void Add(T item)
        {
            int i = LowerBound(item);
            if (i < mItems.Count && mComparer.Compare(item, mItems[i]) == 0)
                mItems[i] = item;
            else
                mItems.Insert(i, item);
        }

        public bool Remove(T item)
        {
            int i = IndexOf(item);
            if (i < 0) return false;
            mItems.RemoveAt(i);
            return true;
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(T item)
        {
            return IndexOf(item) >= 0;
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            mItems.CopyTo(array, arrayIndex);
        }

        public int IndexOf(T item)
        {
            int i = LowerBound(item);
            return i < mItems.Count && mComparer.Compare(item, mItems[i]) == 0 ? i : -1;
        }

        /// <summary>
        /// The item's index, or -1 with the items on either side of where it would stand (the
        /// same item twice past either end; empty when the set is empty).
        /// </summary>
        public int IndexOf(T item, out Range<T> neighbours)
        {
            neighbours = Range<T>.Empty;
            int i = LowerBound(item);
            if (i < mItems.Count && mComparer.Compare(item, mItems[i]) == 0)
                return i;
            if (mItems.Count > 0)
            {
                T before = i > 0 ? mItems[i - 1] : mItems[0];
                T after = i < mItems.Count ? mItems[i] : mItems[mItems.Count - 1];
                neighbours = new Range<T>(before, after);
            }
            return -1;
        }

        /// <summary>
        /// The index of the item equal to the key, or -1 with the indexes on either side (one
        /// index twice past either end; empty when the set is empty).
        /// </summary>
        public int IndexOfOrNearest<TKey>(TKey key, out Range<int> bounds)
        {
            bounds = Range<int>.Empty;
            int i = LowerBound(key);
            if (i < mItems.Count && KeyCompare(key, mItems[i]) == 0)
                return i;
            if (mItems.Count > 0)
                bounds = new Range<int>(i > 0 ? i - 1 : 0, i < mItems.Count ? i : mItems.Count - 1);
            return -1;
        }

        public T GetFirstItem()
        {
            return mItems.Count > 0 ? mItems[0] : default(T);
        }

        public T GetLastItem()
        {
            return mItems.Count > 0 ? mItems[mItems.Count - 1] : default(T);
        }

        public T FindItem<TKey>(TKey key)
        {
            int i = FindIndexOf(key);
            return i >= 0 ? mItems[i] : default(T);
        }

        public int FindIndexOf<TKey>(TKey key)
        {
            int i = LowerBound(key);
            return i < mItems.Count && KeyCompare(key, mItems[i]) == 0 ? i : -1;
        }

        /// <summary>
        /// The first item after the key.
        /// </summary>
        public T FindNextItem<TKey>(TKey key)
        {
            int i = UpperBound(key);
            return i < mItems.Count ? mItems[i] : default(T);
        }

        /// <summary>
        /// The last item before the key.
        /// </summary>
        public T FindPreviousItem<TKey>(TKey key)
        {
            int i = LowerBound(key) - 1;
            return i >= 0 ? mItems[i] : default(T);
        }

        public IEnumerable<T> FindRange<TKey>(TKey start, TKey end)
        {
            return FindRange(start, end, RangeType.Enclosed);
        }

        /// <summary>
        /// The items from start to end: both ends included (Enclosed), the start left out
        /// (ExcludeStart), one more item on each side (Extended), or only the first (First).
        /// </summary>
        public IEnumerable<T> FindRange<TKey>(TKey start, TKey end, RangeType rangetype)
        {
            // the ends are taken in the set's order (a descending set lists the later time first)
            bool reversed = start is T ? mComparer.Compare((T)(object)start, (T)(object)end) > 0
                                       : mKeyComparer != null && mKeyComparer.Compare(start, end) > 0;
            if (reversed)
            {
                TKey tmp = start;
                start = end;
                end = tmp;
            }
            int from = rangetype == RangeType.ExcludeStart ? UpperBound(start) : LowerBound(start);
            int to = UpperBound(end);
            if (rangetype == RangeType.Extended)
            {
                from = Math.Max(0, from - 1);
                to = Math.Min(mItems.Count, to + 1);
            }
            if (rangetype == RangeType.First)
                to = Math.Min(to, from + 1);
            var result = new List<T>();
            for (int i = from; i < to; i++)
                result.Add(mItems[i]);
            return result;
        }

        public IEnumerable<T> GetRange(T start, T end, RangeType rangetype)
        {
            return FindRange(start, end, rangetype);
        }

        public IEnumerator<T> GetEnumerator()
        {
            return mItems.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }
}

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// Static helpers over TreeSet&lt;T&gt;.
    /// </summary>
    internal static class TreeSet
    {
        public static int IndexOfOrNearest<T, TKey>(TreeSet<T> tree, TKey key, out Range<int> bounds)
        {
            return tree.IndexOfOrNearest(key, out bounds);
        }
    }
}
