/*
 * Extension methods that find a value or key in a TreeSetSpan and, when it is not stored, report
 * its nearest neighbours. Each method descends once from Root. It remembers the last node where it
 * turned right, which is the nearest smaller item, and the last node where it turned left, which
 * is the nearest larger item. The index variants add left-subtree Counts to track sorted
 * positions, as TreeSetSpan.IndexOf does. The key-based methods need Comparer to implement the
 * non-generic IComparer and throw InvalidOperationException otherwise.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.T4Grid.Types
{
    public static class TreeSetSpan
    {
        /// <summary>
        /// Forwards the range's Start and End to GetRange, so this overload uses Enclosed.
        /// </summary>
        public static IEnumerable<T> GetRange<T>(this TreeSetSpan<T> tree, Range<T> range) where T : IComparable<T>, ISpannable
        {
            return tree.GetRange(range.Start, range.End);
        }

        public static IEnumerable<T> GetRange<T>(this TreeSetSpan<T> tree, Range<T> range, RangeType rangetype) where T : IComparable<T>, ISpannable
        {
            return tree.GetRange(range.Start, range.End, rangetype);
        }

        /// <summary>
        /// On an exact match, returns that item's index and sets points to Range&lt;T&gt;.Empty.
        /// Otherwise it returns the index of the largest smaller item, with points holding that
        /// item and the smallest larger one, or that item twice when nothing is larger. A value
        /// below every item returns -1 with the first item twice, and an empty tree returns -1 with
        /// default points. With items 10, 20, 30: value 25 gives 1 and (20, 30), 35 gives 2 and
        /// (30, 30), and 5 gives -1 and (10, 10).
        /// </summary>
        public static int IndexOf<T>(this TreeSetSpan<T> tree, T value, out Range<T> points) where T : IComparable<T>, ISpannable
        {
            if (tree.Root == null)
            {
                points = default;
                return -1;
            }

            var current = tree.Root;
            int currentIdx = 0;

            TreeSetSpan<T>.Node<T> lowerBound = null;
            int lowerIdx = 0;

            TreeSetSpan<T>.Node<T> upperBound = null;

            while (current != null)
            {
                int leftsize = current.Left != null ? current.Left.Count : 0;
                int idx = currentIdx + leftsize;
                int cmp = tree.Comparer.Compare(value, current.Item);

                if (cmp == 0)
                {
                    points = Range<T>.Empty;
                    return idx;
                }

                if (cmp < 0)
                {
                    // Turning left means current sorts after value, so the last node where this
                    // happens is the nearest larger item.
                    upperBound = current;
                    current = current.Left;
                    continue;
                }
                else
                {
                    // Turning right means current sorts before value; lowerIdx keeps that node's
                    // sorted position for the result.
                    lowerBound = current;
                    lowerIdx = idx;
                    currentIdx += 1 + (current.Left != null ? current.Left.Count : 0);
                    current = current.Right;
                    continue;
                }
            }

            if (lowerBound != null)
            {
                if (upperBound == null)
                {
                    points = new Range<T>(lowerBound.Item, lowerBound.Item);
                    return lowerIdx;
                }
                else
                {
                    points = new Range<T>(lowerBound.Item, upperBound.Item);
                    return lowerIdx;
                }
            }
            else
            {
                // No smaller item exists, so the leftmost node supplies the first item for both
                // ends of points.
                current = tree.Root;
                while (current.Left != null)
                    current = current.Left;

                points = new Range<T>(current.Item, current.Item);
                return -1;
            }
        }

        /// <summary>
        /// Key-based variant that returns the same index as IndexOf, but fills boundingidxs with
        /// indexes. By the end of the descent, currentIdx equals the number of items below key, and
        /// it is paired with upperIdx when a larger item exists. With items 10, 20, 30: key 25
        /// returns 1 with (2, 2), key 35 returns 2 with (3, 3), and key 5 returns -1 with (0, 0).
        /// An exact match returns its index with Range&lt;int&gt;.Empty.
        /// </summary>
        public static int IndexOfOrNearest<T, TKey>(this TreeSetSpan<T> tree, TKey key, out Range<int> boundingidxs) where T : ISpannable
        {
            if (tree.Root == null)
            {
                boundingidxs = Range<int>.Empty;
                return -1;
            }

            // An empty tree has already returned above, so it never reaches this comparer check.
            IComparer comparer = tree.Comparer as IComparer;
            if (comparer == null)
            {
                Tracing.ErrorTrace($"TreeSetSpan.IndexOf<TKey>(), In order to use this method, the TreeSetSpan must be constructed with an comparer that implements both IComparer<T> and IComparer.");
                throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
            }

            var current = tree.Root;
            int currentIdx = 0;

            TreeSetSpan<T>.Node<T> lowerBound = null;
            int lowerIdx = 0;

            TreeSetSpan<T>.Node<T> upperBound = null;
            int upperIdx = 0;

            int cmp;

            while (current != null)
            {
                int leftsize = current.Left != null ? current.Left.Count : 0;
                int idx = currentIdx + leftsize;
                cmp = comparer.Compare(key, current.Item);

                if (cmp == 0)
                {
                    boundingidxs = Range<int>.Empty;
                    return idx;
                }

                if (cmp < 0)
                {
                    upperBound = current;
                    upperIdx = idx;
                    current = current.Left;
                    continue;
                }
                else
                {
                    lowerBound = current;
                    lowerIdx = idx;
                    currentIdx += 1 + (current.Left != null ? current.Left.Count : 0);
                    current = current.Right;
                    continue;
                }
            }

            if (lowerBound != null)
            {
                if (upperBound == null)
                {
                    boundingidxs = new Range<int>(currentIdx, currentIdx);
                    return lowerIdx;
                }
                else
                {
                    boundingidxs = new Range<int>(currentIdx, upperIdx);
                    return lowerIdx;
                }
            }
            else
            {
                boundingidxs = new Range<int>(0, 0);
                return -1;
            }
        }

        /// <summary>
        /// Returns true with a single-item range on an exact match. Otherwise it returns false,
        /// with values holding the nearest smaller and nearest larger items, or one of them twice
        /// when only one exists. Here greaterBound tracks the smaller neighbour and lowerBound the
        /// larger one. With items 10, 20, 30: key 25 gives (20, 30), 35 gives (30, 30), and 5 gives
        /// (10, 10). An empty tree gives false with default values.
        /// </summary>
        public static bool TryFindNearestItems<T, TKey>(this TreeSetSpan<T> tree, TKey key, out Range<T> values) where T : IComparable<T>, ISpannable
        {
            if (tree.Root == null)
            {
                values = default;
                return false;
            }

            IComparer comparer = tree.Comparer as IComparer;
            if (comparer == null)
            {
                Tracing.ErrorTrace($"TreeSetSpan.TryFindNearestItems<T, TKey>(), In order to use this method, the TreeSetSpan must be constructed with an comparer that implements both IComparer<T> and IComparer.");
                throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
            }

            var current = tree.Root;

            TreeSetSpan<T>.Node<T> greaterBound = null;
            TreeSetSpan<T>.Node<T> lowerBound = null;

            while (current != null)
            {
                int cmp = comparer.Compare(key, current.Item);

                if (cmp == 0)
                {
                    values = new Range<T>(current.Item);
                    return true;
                }

                if (cmp < 0)
                {
                    lowerBound = current;
                    current = current.Left;
                    continue;
                }
                else
                {
                    greaterBound = current;
                    current = current.Right;
                    continue;
                }
            }

            if (greaterBound != null)
            {
                if (lowerBound == null)
                {
                    values = new Range<T>(greaterBound.Item, greaterBound.Item);
                    return false;
                }
                else
                {
                    values = new Range<T>(greaterBound.Item, lowerBound.Item);
                    return false;
                }
            }
            else
            {
                current = tree.Root;
                while (current.Left != null)
                    current = current.Left;
                values = new Range<T>(current.Item, current.Item);
                return false;
            }
        }
    }
}
