/*
 * Holds immutable time-value pairs used as chart data, plus helpers for ordering and enumerating
 * them. DataPoint stores a time and a double, and DataPointAcc adds an integer accumulation index.
 * The two comparers order points by Time with nulls first, and their non-generic Compare also
 * accepts bare DateTime values so a time can be compared against points. DataPointRange wraps an
 * array's enumerator, or one the caller supplies, so it can be used where an IEnumerable is
 * expected.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// Represents data that always has a DateTime and Value.
    /// </summary>
    internal class DataPoint : IDataPointValue, IDataPoint, IDataSourceValue
    {
        private readonly DateTime mTime;
        private readonly double mValue;

        public DataPoint(DateTime time, double val)
        {
            mTime = time;
            mValue = val;
        }

        public DateTime Time { get { return mTime; } }
        public double Value { get { return mValue; } }

		public override string ToString()
		{
			return string.Format("Time: {0}, Value: {1}", mTime, mValue);
		}

        /// <summary>
        /// Exact match on both time and value; double.Equals treats two NaN values as equal, unlike
        /// ==.
        /// </summary>
        public bool IsEqualTo(DataPoint pt)
        {
            return mTime.Equals(pt.mTime) && mValue.Equals(pt.mValue);
        }

        /// <summary>
        /// Explicit implementation: through IDataSourceValue the value is the point itself, not the
        /// double returned by the public Value property.
        /// </summary>
        object IDataSourceValue.Value { get { return this; } }
    }
    internal sealed class DataPointAcc : DataPoint, IAccumable
    {
        private int mAccIdx;

        public DataPointAcc(DateTime time, double val, int accidx)
            : base(time, val) { mAccIdx = accidx; }

        public int AccIndex { get { return mAccIdx; } }
    }
	internal sealed class DataPointComparer : System.Collections.Generic.IComparer<IDataPoint>, System.Collections.IComparer
	{
		private SortDirection mSortDirection = SortDirection.Ascending;

		public DataPointComparer() { }
		public DataPointComparer(SortDirection direction) { mSortDirection = direction; }

		#region IComparer Members
		/// <summary>
		/// Reads a time from a DateTime or an IDataPoint on each side; anything else, null
		/// included, has no time and sorts before any value that has one, so Compare(null, point)
		/// is -1.
		/// </summary>
		public int Compare(object x, object y)
		{
			DateTime? time_x = null, time_y = null;
			if (x is DateTime)
				time_x = (DateTime)x;
			else if (x is IDataPoint)
				time_x = ((IDataPoint)x).Time;

			if (y is IDataPoint)
				time_y = ((IDataPoint)y).Time;
			else if (y is DateTime)
				time_y = (DateTime)y;

			if (time_x.HasValue && time_y.HasValue)
				return time_x.Value.CompareTo(time_y.Value);
			else if (!time_x.HasValue && !time_y.HasValue)
				return 0;
			else if (!time_x.HasValue)
				return -1;
			else if (!time_y.HasValue)
				return 1;
			else
				return 0;
		}

		#endregion

		#region IComparer<IDataPoint> Members

		/// <summary>
		/// Orders by Time with nulls first; in Descending mode any nonzero result is negated, so
		/// Compare(null, point) becomes 1.
		/// </summary>
		public int Compare(IDataPoint point1, IDataPoint point2)
		{
			int result = 0;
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
				result = -1;
			}
			else if (point1 != null && point2 == null)
			{
				result = 1;
			}
			if (result != 0 && mSortDirection == SortDirection.Descending)
				result *= -1;
			return result;
		}

		#endregion
	}
	/// <summary>
	/// Same ordering as the non-generic comparer, typed to one point type so lists of that type can
	/// be sorted with it directly.
	/// </summary>
	internal sealed class DataPointComparer<T> : System.Collections.Generic.IComparer<T>, System.Collections.IComparer where T : IDataPoint
	{
		private SortDirection mSortDirection = SortDirection.Ascending;

		public DataPointComparer() { }
		public DataPointComparer(SortDirection direction) { mSortDirection = direction; }

		#region IComparer Members
		public int Compare(object x, object y)
		{
			DateTime? time_x = null, time_y = null;
			if (x is DateTime)
				time_x = (DateTime)x;
			else if (x is IDataPoint)
				time_x = ((IDataPoint)x).Time;

			if (y is IDataPoint)
				time_y = ((IDataPoint)y).Time;
			else if (y is DateTime)
				time_y = (DateTime)y;

			if (time_x.HasValue && time_y.HasValue)
				return time_x.Value.CompareTo(time_y.Value);
			else if (!time_x.HasValue && !time_y.HasValue)
				return 0;
			else if (!time_x.HasValue)
				return -1;
			else if (!time_y.HasValue)
				return 1;
			else
				return 0;
		}

		#endregion

		#region IComparer<IDataPoint> Members

		public int Compare(T point1, T point2)
		{
			int result = 0;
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
				result = -1;
			}
			else if (point1 != null && point2 == null)
			{
				result = 1;
			}
			if (result != 0 && mSortDirection == SortDirection.Descending)
				result *= -1;
			return result;
		}

		#endregion
	}
	internal sealed class DataPointRange : System.Collections.IEnumerable
	{
		private readonly System.Collections.IEnumerator mEnumerator;

		public DataPointRange(IDataPoint[] points)
		{
			mEnumerator = points.GetEnumerator();
		}
		public DataPointRange(System.Collections.IEnumerator enumerator)
		{
			mEnumerator = enumerator;
		}

		/// <summary>
		/// The enumerator is created once, at construction, so every GetEnumerator call returns
		/// that same instance along with its current position.
		/// </summary>
		public System.Collections.IEnumerator GetEnumerator() { return mEnumerator; }
	}
}
