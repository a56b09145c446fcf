/*
 * Holds an inclusive span of whole calendar days. Every constructor cuts the time of day off
 * through PruneDate, so all comparisons work per day. An empty range carries a flag plus
 * placeholder dates. Expanded, Intersection and Remove build new instances and leave their inputs
 * unchanged.
 */
using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart
{
	public class DateRange
	{
		public readonly static DateRange Empty = new DateRange();

		/// <summary>
		/// Placeholder dates kept by empty ranges; Equals and == check the empty flags before they
		/// compare these.
		/// </summary>
		readonly DateTime mStartDate = new DateTime(2000, 1, 1, 0, 0, 0, 0);
		readonly DateTime mEndDate = new DateTime(2000, 1, 1, 0, 0, 0, 0);
		readonly bool mIsEmpty = true;

		public DateRange()
		{
		}

		public DateRange(DateTime date)
		{
			// Single-day range: start and end are the same pruned date, so Count is 1.
			mStartDate = DateRange.PruneDate(date);
			mEndDate = DateRange.PruneDate(date);
			mIsEmpty = false;
		}

		public DateRange(DateTime startdate, DateTime enddate)
		{
			mStartDate = DateRange.PruneDate(startdate);
			mEndDate = DateRange.PruneDate(enddate);
			mIsEmpty = false;
		}

		/// <summary>
		/// An empty TimeRange leaves this range empty. Otherwise both ends are cut to their dates,
		/// so 10 PM to 2 AM the next day covers two days.
		/// </summary>
		public DateRange(TimeRange rng)
		{
			if(!rng.IsEmpty) {
				mStartDate = DateRange.PruneDate(rng.StartTime);
				mEndDate = DateRange.PruneDate(rng.EndTime);
				mIsEmpty = false;
			}
		}

		public static DateTime PruneDate(DateTime dt)
		{
			return dt.Date;
		}

		public bool IsEmpty
		{
			get { return mIsEmpty; }
		}

		/// <summary>
		/// Inclusive day count: 3/1 to 3/3 is 2 days apart plus 1, giving 3. A range whose end
		/// precedes its start gives a value below 1.
		/// </summary>
		public int Count { 
			get { 
				if(mIsEmpty) 
					return 0;
				return (mEndDate - mStartDate).Days + 1;
			}
		}

		public DateTime StartDate { get { return mStartDate; } }
		public DateTime EndDate { get { return mEndDate; } }

		public bool IsNormal
		{
			get { return mEndDate >= mStartDate; }
		}

		/// <summary>
		/// The time of day is dropped first, so any moment on the end date counts as inside.
		/// </summary>
		public bool Contains(DateTime time)
		{
			time = DateRange.PruneDate(time);
			return (time >= mStartDate && time <= mEndDate);
		}

		public bool Contains(DateRange rng)
		{
			return Contains(rng.StartDate) && Contains(rng.EndDate);
		}

		public bool Intersects(TimeRange rng)
		{
			return Intersects(new DateRange(rng));
		}

		/// <summary>
		/// True when either end of rng lies inside this range, or this range lies within rng. For
		/// example, 3/1-3/10 and 3/5-3/20 intersect through rng's start.
		/// </summary>
		public bool Intersects(DateRange rng)
		{
			return Contains(rng.StartDate) || Contains(rng.EndDate) || ((StartDate >= rng.StartDate) && (EndDate <= rng.EndDate));
		}

		public DateRange Expanded(DateTime val)
		{
			return Expanded(new DateRange(val, val));
		}

		public DateRange Expanded(TimeRange rng)
		{
			return Expanded(new DateRange(rng));
		}

		/// <summary>
		/// If either side is empty, the other is returned as is. Otherwise both are normalized and
		/// the result runs from the earliest start to the latest end. For example, 3/5-3/10
		/// expanded by 3/1 gives 3/1-3/10.
		/// </summary>
		public DateRange Expanded(DateRange rng)
		{
			if(IsEmpty && !rng.IsEmpty)
				return rng;
			if(!IsEmpty && rng.IsEmpty)
				return this;
			if(IsEmpty && rng.IsEmpty)
				return this;

			DateRange rt1 = Normalized();
			DateRange rt2 = rng.Normalized();
			DateTime startdate = (rt2.StartDate.CompareTo(rt1.StartDate) < 0) ? rt2.StartDate : rt1.StartDate;
			DateTime enddate = (rt2.EndDate.CompareTo(rt1.EndDate) > 0) ? rt2.EndDate : rt1.EndDate;
			return new DateRange(startdate, enddate);
		}

		public DateRange Normalized()
		{
			if(!IsNormal)
				return Reversed();
			return this;
		}
		
		public DateRange Reversed()
		{
			return new DateRange(mEndDate, mStartDate);
		}

		public override bool Equals(object obj)
		{
			DateRange rng = obj as DateRange;
			if((object)rng == null)
				return false;
			if(rng.mIsEmpty && this.mIsEmpty)
				return true;
			return rng.mStartDate == this.mStartDate && rng.mEndDate == this.mEndDate;
		}

		public override int GetHashCode()
		{
			return mStartDate.GetHashCode()^mEndDate.GetHashCode();
		}

		public override string ToString()
		{
			if(IsEmpty)
				return "<Empty>";

			// The day figure is end minus start, so it is one less than Count for the same range.
			return string.Format("{0:MM/dd/yyyy} to {1:MM/dd/yyyy}  ({2} days)", mStartDate, mEndDate, (mEndDate - mStartDate).TotalDays);
		}

		/// <summary>
		/// Takes the later start and the earlier end: 3/1-3/10 with 3/5-3/20 gives 3/5-3/10.
		/// </summary>
		public static DateRange Intersection(DateRange r1, DateRange r2)
		{
			if(r1.IsEmpty || r2.IsEmpty || !r1.Intersects(r2))
				return Empty;

			DateTime startdate = (r1.StartDate > r2.StartDate) ? r1.StartDate : r2.StartDate;
			DateTime enddate = (r1.EndDate < r2.EndDate) ? r1.EndDate : r2.EndDate;
			return new DateRange(startdate, enddate);
		}

		/// <summary>
		/// Returns the days of r1 outside r2 as up to two pieces: those before r2 starts and those
		/// after r2 ends. A piece is kept only if its end is not before its start. For example,
		/// 3/1-3/10 minus 3/4-3/6 gives 3/1-3/3 and 3/7-3/10.
		/// </summary>
		public static DateRange[] Remove(DateRange r1, DateRange r2)
		{
			if(!r1.Intersects(r2))
				return new DateRange[] {r1};

			List<DateRange> rngs = new List<DateRange>();

			DateRange lowerleft = new DateRange(r1.StartDate, r2.StartDate.AddDays(-1.0));
			if(lowerleft.IsNormal) {
				rngs.Add(lowerleft);
			}

			DateRange rngupperleft = new DateRange(r2.EndDate.AddDays(1.0), r1.EndDate);
			if(rngupperleft.IsNormal) {
				rngs.Add(rngupperleft);
			}

			return rngs.ToArray();
		}

		/// <summary>
		/// Two empty ranges are equal whatever their dates; the object casts keep the null checks
		/// from calling this operator again.
		/// </summary>
		public static bool operator ==(DateRange rng1, DateRange rng2)
		{
			if(object.ReferenceEquals(rng1, rng2))
				return true;

			if((object)rng1 == null || (object)rng2 == null)
				return false;

			if(rng1.mIsEmpty && rng2.mIsEmpty)
				return true;

			return rng1.mStartDate == rng2.mStartDate && rng1.mEndDate == rng2.mEndDate;
		}

		public static bool operator !=(DateRange rng1, DateRange rng2)
		{
			return !(rng1 == rng2);
		}
	}
}
