/*
 * Time-ordered store of IDataPoint values with at most one point per timestamp, kept in a
 * TreeSetSNP sorted on Time by the nested comparer. Writers can add (replacing any point at the
 * same time), remove, purge the tail or clear. Readers look points up by position, exact time,
 * nearest time, neighbours or time range, and enumerate in ascending time. GetSnapshot yields a
 * second DataSeries over the tree's snapshot; on that copy each mutator logs an error and returns
 * without changing anything. The private IndexOfOrNearest is the shared step behind the nearest,
 * closest-greater and closest-smaller lookups.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DALLEDEX.Plugin.Chart.DataProvider;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.Plugin.Chart
{
    // DataSeries is the primary storage mechanism used by studies and plugins to hold
    // time series data for computations. At the heart of the structure is a tree data structure
    // and provides time indexed retrieval.
    public class DataSeries : IDataSource, IEnumerable<IDataPoint>
    {
        // The underlying storage, where the items are maintained as snap shots:
        // Adding or removing items results in new data sets to be created
        private TreeSetSNP<IDataPoint> mData;

        public bool IsSnapshot { get; } = false;

        public DataSeries()
        {
            // The default comparer direction is ascending, so index 0 holds the earliest point and
            // the last index the latest.
            mData = new TreeSetSNP<IDataPoint>(new DataPointComparer<IDataPoint>());
        }

        private DataSeries(DataSeries series)
        {
            mData = series.mData.GetSnapshot();
            // IsSnapshot has only a getter, so this flag is fixed at construction; it is what the
            // mutators check.
            this.IsSnapshot = true;
        }

        public DataSeries GetSnapshot()
        {
            var newSeries = new DataSeries(this);

            return (newSeries);
        }

        #region public methods

        public int Count
        {
            get
            {
                return mData.Count;
            }
        }

        public IDataPoint this[int index]
        {
            get { return mData[index]; }
        }

        public IDataPoint this[DateTime dt]
        {
            // Exact-time lookup; AddDataPoint treats a null result as meaning there is no point at
            // that time.
            get { return mData.FindItem<DateTime>(dt); }
        } 

        public Range<DateTime> SeriesTimeRange
        {
            get
            {
                // An empty series gives Range.Empty. Otherwise the range is expanded by the first
                // and last times, so points at 09:30 and 16:00 give 09:30–16:00.
                Range<DateTime> result = Range<DateTime>.Empty;
                if (this.Count > 0)
                {
                    IDataPoint first = GetFirstItem();
                    IDataPoint last = GetLastItem();

                    if (first != null)
                    {
                        result = result.Expanded(first.Time);
                    }
                    if (last != null)
                    {
                        result = result.Expanded(last.Time);
                    }
                }
                return result;
            }
        }

        public void BeginUpdate()
        {
        }

        public void EndUpdate()
        {
        }

        // to be used by the implementing series where dealing with one series
        public void AddDataPoint(IDataPoint pt)
        {
            // Every mutator checks for a snapshot first, so a read-only copy never changes; the
            // refusal is only traced, not thrown.
            if (this.IsSnapshot)
            {
                Tracing.ErrorTrace("DataSeries.AddDataPoint(), Operation not valid on a snapshot.");
                return;
            }

            // Keeps one point per timestamp: an existing point with the same Time is removed
            // before the new one is added, so the newer point wins.
            IDataPoint item = mData.FindItem<DateTime>(pt.Time);
            if (item != null)
            {
                // Replace old item with new item
                mData.Remove(item);
                mData.Add(pt);
            }
            else
            {
                mData.Add(pt);
            }
        }

        public void RemoveDataPoint(IDataPoint pt)
        {
            if (this.IsSnapshot)
            {
                Tracing.ErrorTrace("DataSeries.RemoveDataPoint(), Operation not valid on a snapshot.");
                return;
            }

            mData.Remove(pt);
        }

        public void PurgePointsFollowing(DateTime purgeTime)
        {
            if (this.IsSnapshot)
            {
                Tracing.ErrorTrace("DataSeries.PurgePointsFollowing(), Operation not valid on a snapshot.");
                return;
            }

            IDataPoint pt = mData.GetLastItem();
            // Walks back from the end, and points exactly at purgeTime stay. With points at 10:00,
            // 10:01 and 10:02 and purgeTime 10:01, only 10:02 is removed.
            while (pt != null && pt.Time > purgeTime)
            {
                mData.Remove(pt);
                // The last item is fetched again after every removal rather than stepping from the
                // removed node.
                pt = mData.GetLastItem(); // TreeSetSNP remove compromised the node: better way to progress down
            }
        }

        public void Clear()
        {
            if (this.IsSnapshot)
            {
                Tracing.ErrorTrace("DataSeries.Clear(), Operation not valid on a snapshot.");
                return;
            }

            mData.Clear();
        }

        // Utility methods
        public IEnumerable<IDataPoint> PointsBetween(Range<DateTime> range)
        {
            // The point at range.Start is left out.
            return mData.FindRange<DateTime>(range.Start, range.End, RangeType.ExcludeStart);
        }

        public IEnumerable<IDataPoint> PointsBetween(Range<DateTime> range, RangeType rangetype)
        {
            // Any range type other than IncludeStartEnd is searched as ExcludeStart.
            var searchRange = rangetype == RangeType.IncludeStartEnd ? 
                        RangeType.IncludeStartEnd : RangeType.ExcludeStart;
            return mData.FindRange<DateTime>(range.Start, range.End, searchRange);
        }

        public IEnumerable<IDataPoint> GetPointsBetween(TimeRange range, RangeType rangetype)
        {
            var searchRange = rangetype == RangeType.IncludeStartEnd ?
                           RangeType.IncludeStartEnd : RangeType.ExcludeStart;
            return mData.FindRange<DateTime>(range.StartTime, range.EndTime, searchRange);
        }

        // internal use, by study implementations
        /// <summary>
        /// The index of the point at dt, or -1 with the indexes of the points on either side
        /// (the same index twice past either end). The tree's IndexOfOrNearest gives the exact
        /// match or else the nearest earlier point (-1 when there is none).
        /// </summary>
        private int IndexOfOrNearest(DateTime dt, out Range<int> neighborIndex)
        {
            int found = mData.IndexOfOrNearest<IDataPoint, DateTime>(dt, out neighborIndex);
            // A found index whose time differs marks the nearest earlier point, not a match. With
            // 10:00 at index 0 and 10:05 at index 1, dt 10:02 gives found 0, neighbours (0, 1) and
            // result -1. dt 10:07 gives neighbours (1, 1).
            if (found >= 0 && mData[found].Time != dt)
            {
                // Math.Min keeps End inside the series when the earlier point is the last one.
                neighborIndex = new Range<int>(found, Math.Min(found + 1, mData.Count - 1));
                found = -1;
            }
            return found;
        }

        public IDataPoint GetNearestItem(DateTime dt)
        {
            Range<int> neighborIndex = Range<int>.Empty;
            int found = IndexOfOrNearest(dt, out neighborIndex);

            if (found >= 0)
            {
                return mData[found];
            }
            else if (!neighborIndex.IsEmpty)
            {
                // gt holds the point at Start, the earlier neighbour, and lt the one at End. When
                // both indexes are equal they are the same point.
                IDataPoint gt = mData[neighborIndex.Start];
                IDataPoint lt = neighborIndex.Start == neighborIndex.End ? gt : mData[neighborIndex.End];

                // determine closest to the search date
                long  gtDelta = Math.Abs(dt.Ticks - gt.Time.Ticks);
                // Distances are compared in ticks. With neighbours 10:00 and 10:05, dt 10:02 picks
                // 10:00; at exactly 10:02:30 the deltas tie, and the strict comparison picks lt.
                long  ltDelta = Math.Abs(dt.Ticks - lt.Time.Ticks);

                // Do not necessarily return an exact match
                return gtDelta < ltDelta ? gt : lt;
            }
            // Reached when there is neither an exact match nor a neighbour range.
            return null;  // no data exists
        }

        public IDataPoint GetClosestGreaterItem(DateTime dt)
        {
            Range<int> neighborIndex = Range<int>.Empty;
            int found = IndexOfOrNearest(dt, out neighborIndex);

            // An exact match is returned as is. Otherwise End is returned unless Start is the last
            // index; with neighbours 10:00 and 10:05, dt 10:02 gives 10:05.
            if (found >= 0)
            {
                return mData[found];
            }
            else if (!neighborIndex.IsEmpty && neighborIndex.Start != (mData.Count - 1))
            {
                return mData[neighborIndex.End];
            }
            return null;  // no data exists
        }

        public IDataPoint GetClosestSmallerItem(DateTime dt)
        {
            Range<int> neighborIndex = Range<int>.Empty;
            int found = IndexOfOrNearest(dt, out neighborIndex);

            // An exact match is returned as is. Otherwise Start is returned unless End is index 0;
            // with neighbours 10:00 and 10:05, dt 10:02 gives 10:00.
            if (found >= 0)
            {
                return mData[found];
            }
            else if (!neighborIndex.IsEmpty && neighborIndex.End != 0)
            {
                return mData[neighborIndex.Start];
            }
            return null;  // no data exists
        }

        // Utility methods
        public IDataPoint GetPreceedingItem(DateTime dt)
        {
            return mData.FindPreviousItem<DateTime>(dt);
        }

        public IDataPoint GetNextItem(DateTime dt)
        {
            return mData.FindNextItem<DateTime>(dt);
        }

        public IDataPoint GetFirstItem()
        {
            return mData.GetFirstItem();
        }

        public IDataPoint GetLastItem()
        {
            return mData.GetLastItem();
        }

        #endregion public methods

        #region IEnumerable
        public IEnumerator<IDataPoint> GetEnumerator()
        {
            // Enumeration follows the tree's order, ascending by time.
            return mData.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return mData.GetEnumerator();
        }
        #endregion IEnumerable

        /// <summary>
        /// Orders points by Time. With SortDirection.Descending every non-zero result is negated,
        /// so 10:00 against 10:05 gives 1 instead of -1.
        /// </summary>
        internal sealed class DataPointComparer<K> : IComparer<K>, IComparer where K : IDataPoint
        {
            private SortDirection mSortDirection = SortDirection.Ascending;

            public DataPointComparer() {}
            public DataPointComparer(SortDirection direction)
            {
                mSortDirection = direction;
            }

            /// <summary>
            /// Untyped overload where either argument may be a bare DateTime, so a time can be
            /// compared with a point. A side that yields no time sorts before one that does, and
            /// two such sides compare equal.
            /// </summary>
            public int Compare(object x, object y)
            {
                DateTime? date1 = null;
                DateTime? date2 = null;

                if (x is DateTime)
                {
                    date1 = (DateTime)x;
                }
                else if (x is DataPoint)
                {
                    date1 = ((DataPoint)x).Time;
                }

                if (y is IDataPoint)
                {
                    date2 = ((IDataPoint)y).Time;
                }
                else if (y is DateTime)
                {
                    date2 = (DateTime)y;
                }

                if (date1 != null && date2 != null)
                {
                    return date1.Value.CompareTo(date2.Value);
                }
                else if (date1 == null && date2 == null)
                {
                    return 0;
                }
                else if (date1 == null)
                    return -1;
                else if (date2 == null)
                    return 1;
                return 0;
            }

            public int Compare(K point1, K point2)
            {
                int result = 0;

                // A null point sorts before a non-null one, and two nulls compare equal.
                if (point1 != null && point2 != null)
                {
                    result = point1.Time.CompareTo(point2.Time);
                }
                else if (point1 == null && point2 == null)
                {
                    result = 0;
                }
                else if (point1 == null && point2 != null)
                {
                    result = -1; // should never happen
                }
                else if (point1 != null && point2 == null)
                {
                    result = 1; // should never happen also
                }

                // This restores the original behavior, shouldn't be a part of the comparator
                if (result != 0 && mSortDirection == SortDirection.Descending)
                {
                    result *= (-1);
                }

                return result;
            }
        }
    }
}
