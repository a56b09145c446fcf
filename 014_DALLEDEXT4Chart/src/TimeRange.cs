/*
 * Holds a closed DateTime interval with a separate empty flag, so an empty range differs from a
 * one-instant range at DateTime.MinValue. Expanded and Intersect normalize ranges whose end is
 * before their start, then build the hull or the overlap; an empty input is treated as identity by
 * Expanded and yields Empty from Intersect. Equality treats any two empty ranges as equal and
 * otherwise compares both ends, and implicit conversions go to and from Range<DateTime>.
 */
using System;
using System.Windows.Forms;

using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart
{
	public class TimeRange
	{
		public static readonly TimeRange Empty = new TimeRange();
		/// <summary>
		/// Max and Infinite both span MinValue to MaxValue and are non-empty.
		/// </summary>
		public static readonly TimeRange Max = new TimeRange(System.DateTime.MinValue, System.DateTime.MaxValue);
		public static readonly TimeRange Infinite = new TimeRange(System.DateTime.MinValue, System.DateTime.MaxValue);
		
		private DateTime mStartTime = DateTime.MinValue;
		private DateTime mEndTime = DateTime.MinValue;
		private bool mIsEmpty = true;
		
		public TimeRange()
		{
		}
		
		public TimeRange(DateTime time)
		{
			mStartTime = time;
			mEndTime = time;
			
			mIsEmpty = false;
		}
		
		public TimeRange(DateTime starttime, DateTime endtime)
		{
			mStartTime = starttime;
			mEndTime = endtime;
			
			mIsEmpty = false;
		}
		
		public bool IsEmpty { get { return mIsEmpty; } }
		public DateTime StartTime { get { return mStartTime; } }
		public DateTime EndTime { get { return mEndTime; } }
		
		/// <summary>
		/// False when end is before start, as Reversed can produce; Normalized swaps such a range
		/// back.
		/// </summary>
		public bool IsNormal { get { return mEndTime >= mStartTime; } }
		
		
		public bool Contains(DateTime time)
		{
			// Both ends are inclusive, and the stored ends are used as they stand, without
			// normalizing.
			return time >= mStartTime && time <= mEndTime;
		}
		
		public bool Intersects(TimeRange rng)
		{
			// The third test catches this range lying wholly inside rng, e.g. 10:00-12:00 inside
			// 09:00-13:00, where neither of rng's ends falls in this range.
			return Contains(rng.StartTime) || Contains(rng.EndTime) || StartTime >= rng.StartTime && EndTime <= rng.EndTime;
		}
		
		public TimeRange Expanded(DateTime val)
		{
			return Expanded(new TimeRange(val, val));
		}
		
		public TimeRange Expanded(TimeRange rng)
		{
			// Example: 10:00-12:00 expanded by 09:00-11:00 takes the earlier start and later end,
			// giving 09:00-12:00.
			if(IsEmpty && !rng.IsEmpty) return rng;
			else if(!IsEmpty && rng.IsEmpty) return this;
			else if(IsEmpty && rng.IsEmpty) return this;
			
			TimeRange nthis = Normalized();
			TimeRange rng2 = rng.Normalized();
			
			DateTime newstart  = rng2.StartTime.CompareTo(nthis.StartTime) < 0 ? rng2.StartTime : nthis.StartTime;
			DateTime newend = rng2.EndTime.CompareTo(nthis.EndTime) > 0 ? rng2.EndTime : nthis.EndTime;
				
			return new TimeRange(newstart, newend);
		}
		
		public TimeRange Intersect(TimeRange rng)
		{
			// Example: 10:00-12:00 with 11:00-13:00 takes the later start and earlier end, giving
			// 11:00-12:00.
			if(IsEmpty || rng.IsEmpty || !Intersects(rng)) return TimeRange.Empty;
			
			TimeRange nthis = Normalized();
			TimeRange rng2 = rng.Normalized();
			
			DateTime newstart  = rng2.StartTime.CompareTo(nthis.StartTime) < 0 ? nthis.StartTime: rng2.StartTime;
			DateTime newend = rng2.EndTime.CompareTo(nthis.EndTime) > 0 ? nthis.EndTime : rng2.EndTime;
				
			return new TimeRange(newstart, newend);
		}

		public TimeRange Normalized()
		{
			if(!IsNormal) return Reversed();
			else return this;
		}
		
		public TimeRange Reversed()
		{
			return new TimeRange(mEndTime, mStartTime);
		}
		
		public override bool Equals(object obj)
		{
			TimeRange rng = obj as TimeRange;
			
			if(rng == null) return false;
			
			// Two empty ranges are equal whatever ends they store.
			if(mIsEmpty && rng.mIsEmpty) return true;
			return (rng.mStartTime == mStartTime) && (rng.mEndTime == mEndTime);
		}
		
		public override int GetHashCode()
		{
			// Only the parameterless constructor leaves the empty flag set, and it keeps both ends
			// at MinValue, so every empty range hashes alike and the hash agrees with Equals.
			return mStartTime.GetHashCode() ^ mEndTime.GetHashCode();
		}
		
		public override string ToString()
		{
			if(IsEmpty) return "<Empty>";
			else
			{
				return string.Format("{0:MM/dd/yyyy HH:mm:ss.fff} to {1:MM/dd/yyyy HH:mm:ss.fff}", mStartTime, mEndTime);
			}
		}

		public static bool operator == (TimeRange rng1, TimeRange rng2)
		{
			if((object)rng1 == (object)rng2) // AWESOME ... we get to check if rng1 == null and rng2 == null??
			{
				return true;
			}
			else if((object)rng1 == null || (object)rng2 == null)
			{
				return false;
			}
			
			// Mirrors Equals so that == and Equals agree on empty ranges.
			if(rng1.mIsEmpty && rng2.mIsEmpty)
			{
				return true;
			}
			
			return rng1.mStartTime == rng2.mStartTime && rng1.mEndTime == rng2.mEndTime;
		}
		
		public static bool operator != (TimeRange rng1, TimeRange rng2)
		{
			return !(rng1 == rng2);
		}
		
		/// <summary>
		/// Both conversions create non-empty ranges, so converting TimeRange.Empty gives a
		/// MinValue-to-MinValue instant.
		/// </summary>
		public static implicit operator TimeRange(Range<DateTime> rng)
			{ return new TimeRange(rng.Start, rng.End); }
		
		public static implicit operator Range<DateTime>(TimeRange rng)
			{ return Range.Of<DateTime>(rng.StartTime, rng.EndTime); }
		
	}
}
