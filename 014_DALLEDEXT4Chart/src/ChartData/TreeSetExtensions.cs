using System;
using DALLEDEX.T4Grid.Types;
using Range = DALLEDEX.T4Grid.Types.Range<int>;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// Defines various extension methods on TreeSet related to IDataPoint instances.
    /// </summary>
    internal static class TreeSetExtensions
    {
        /// <summary>
        /// Get the closest item in the tree to the key.
        /// </summary>
        /// <typeparam name="T">The IDataPoint type.</typeparam>
        /// <param name="tree">The tree.</param>
        /// <param name="key">The key to look for.</param>
        /// <returns>The closest item, or default value (usually null) if not found.</returns>
        public static T FindClosestItem<T>(this TreeSet<T> tree, DateTime key)
            where T : IDataPoint
        {
            Range range = Range.Empty;
            // A negative index means the key was not found exactly; the range then holds the
            // neighbouring indices, or is empty when the tree has nothing to compare.
            int index = TreeSet.IndexOfOrNearest<T, DateTime>(tree, key, out range);

            if (index >= 0)
            {
                return tree[index];
            }
            else if (!range.IsEmpty)
            {
                T n1 = tree[range.Start];
                // At either end of the tree the range has one index, so both candidates are the
                // same item.
                T n2 = range.Start == range.End ? n1 : tree[range.End];

                long diff1 = Math.Abs(key.Ticks - n1.Time.Ticks);
                long diff2 = Math.Abs(key.Ticks - n2.Time.Ticks);

                // On a tie the later item, n2, wins. For example, with items at 10:00 and 10:02
                // and a key of 10:01, the one at 10:02 is returned.
                return diff1 < diff2 ? n1 : n2;
            }
            else
            {
                return default(T);
            }
        }

        /// <summary>
        /// Get the closest smaller value to the key.
        /// </summary>
        /// <typeparam name="T">The IDataPoint type.</typeparam>
        /// <param name="tree">The tree.</param>
        /// <param name="key">The key to look for.</param>
        /// <returns>The closest smaller value to the key, or default value if not found.</returns>
        public static T FindClosestSmallerItem<T>(this TreeSet<T> tree, DateTime key)
            where T : IDataPoint
        {
            Range range = Range.Empty;
            int index = TreeSet.IndexOfOrNearest<T, DateTime>(tree, key, out range);

            if (index >= 0)
            {
                return tree[index];
            }
            else if (!range.IsEmpty)
            {
                // Returns nothing when no item earlier than the key exists.
                if (tree[range.Start].Time > key) return default(T);

                T n1 = tree[range.Start];
                T n2 = tree[range.End];

                return tree[range.Start];
            }
            else
            {
                return default(T);
            }
        }

        /// <summary>
        /// Get the closest greater value to the key.
        /// </summary>
        /// <typeparam name="T">The IDataPoint type.</typeparam>
        /// <param name="tree">The tree.</param>
        /// <param name="key">The key to look for.</param>
        /// <returns>The closest greater value to the key, or default value if not found.</returns>
        public static T FindClosestGreaterItem<T>(this TreeSet<T> tree, DateTime key)
            where T : IDataPoint
        {
            Range range = Range.Empty;
            int index = TreeSet.IndexOfOrNearest<T, DateTime>(tree, key, out range);

            if (index >= 0)
            {
                return tree[index];
            }
            else if (!range.IsEmpty)
            {
                // Returns nothing when no item later than the key exists.
                if (tree[range.End].Time < key) return default(T);

                T n1 = tree[range.Start];
                T n2 = tree[range.End];

                return tree[range.End];
            }
            else
            {
                return default(T);
            }
        }
    }
}
