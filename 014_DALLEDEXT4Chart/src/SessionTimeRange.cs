/*
 * Models a daily session window as a start and end SessionTime that may wrap past midnight. A
 * range comes from two times, from "start-end" text containing ':', or from eight digits HHmmHHmm;
 * bad text is traced and leaves both ends SessionTime.Empty instead of throwing. Equal ends count
 * as empty and all-inclusive, so Contains and Intersects accept every time for such a range.
 * Overnight ranges, where start is after end, are handled by wrapping across midnight in Contains
 * and TimeSpan. JSON goes through SessionTimeRangeConverter, and CompareTo sorts overnight ranges
 * before daytime ones.
 */
using System;
using System.Windows.Forms;
using System.Text;

using Newtonsoft.Json;

namespace DALLEDEX.T4Chart
{
	[JsonConverter(typeof(SessionTimeRangeConverter))]
	public class SessionTimeRange : IComparable<SessionTimeRange>
	{
		/// <summary>
		/// Shared range whose ends are both SessionTime.Empty, so IsEmpty is true for it.
		/// </summary>
		public static readonly SessionTimeRange Empty;

		private readonly SessionTime mStartTime;
		private readonly SessionTime mEndTime;
		
		static SessionTimeRange()
			=> Empty = new SessionTimeRange();
		
		public SessionTimeRange()
		{ mStartTime = mEndTime = SessionTime.Empty; }
		
		public SessionTimeRange(SessionTime start, SessionTime end)
		{
			mStartTime = start;
			mEndTime = end;
		}
		
		/// <summary>
		/// Example: "09301600" takes the eight-digit branch and gives 09:30 to 16:00.
		/// </summary>
		public SessionTimeRange(string enc)
		{
			if(enc.Contains(":") && enc.Contains("-"))
			{
				// RemoveEmptyEntries lets doubled dashes still give two parts; three or more parts
				// fall to the error branch.
				string[] strs = enc.Split(new string[] { "-" }, StringSplitOptions.RemoveEmptyEntries);
				if(strs.Length == 2)
				{
					mStartTime = new SessionTime(strs[0]);
					mEndTime = new SessionTime(strs[1]);
				}
				else
				{
					Tracing.ErrorTrace("SessionTimeRange(), Encoding not valid: '{0}'", enc);
					mEndTime = mStartTime = SessionTime.Empty;
				}
			}
			else
			{
				if(enc.Length != 8)
				{
					Tracing.ErrorTrace("SessionTimeRange(), Encoding not valid: '{0}'", enc);
					mEndTime = mStartTime = SessionTime.Empty;
				}
				else
				{
					string s1 = enc.Substring(0, 2);
					string s2 = enc.Substring(2, 2);
					string s3 = enc.Substring(4, 2);
					string s4 = enc.Substring(6, 2);
					
					int sh, sm, eh, em;
					if(int.TryParse(s1, out sh)
						&& int.TryParse(s2, out sm)
						&& int.TryParse(s3, out eh)
						&& int.TryParse(s4, out em)
					)
					{
						// Hours must be 0-23 and minutes 0-59, so "24000100" parses as numbers but
						// is rejected here.
						if(sh >= 0 && sh <= 23
							&& sm >= 0 && sm <= 59
							&& eh >= 0 && eh <= 23
							&& em >= 0 && em <= 59)
						{
							mStartTime = new SessionTime(sh, sm);
							mEndTime = new SessionTime(eh, em);
						}
						else
						{
							Tracing.ErrorTrace("SessionTimeRange(), Encoding not valid: '{0}'", enc);
							mEndTime = mStartTime = SessionTime.Empty;
						}
					}
					else
					{
						Tracing.ErrorTrace("SessionTimeRange(), Encoding not valid: '{0}'", enc);
						mEndTime = mStartTime = SessionTime.Empty;
					}
				}
			}
		}
		
		
		/// <summary>
		/// Any range with equal ends, such as 08:00-08:00, is treated as empty and means the whole
		/// day.
		/// </summary>
		public bool IsEmpty
			{ get { return ((mStartTime == SessionTime.Empty) && (mEndTime == SessionTime.Empty)) || (mStartTime == mEndTime); } }
		
		public bool IsAllInclusive
			{ get { return IsEmpty || mStartTime == mEndTime; } }
		
		/// <summary>
		/// Example: 17:00-08:15 is overnight because its start compares greater than its end.
		/// </summary>
		public bool IsOvernight
			{ get { return mStartTime > mEndTime; } }
		
		/// <summary>
		/// Empty ranges report midnight for both ends, which TimeSpan relies on.
		/// </summary>
		public SessionTime StartTime
			{ get { return IsEmpty ? (new SessionTime(0,0,0)) : mStartTime; } }
		
		public SessionTime EndTime
			{ get { return IsEmpty ? (new SessionTime(0,0,0)) : mEndTime; } }
			
		public TimeSpan TimeSpan
		{
			get
			{
				// since i am interested in only the time, i will start the timespan at january first, 2000 a.d. this is presumably a date far enough back.
				DateTime dt = new DateTime(2000, 1, 1, 0, 0, 0); 

		
				// Example: 09:30-16:00 has start before end and returns 6.5 hours.
				DateTime start = StartTime.ToDateTime(dt);
				DateTime end = EndTime.ToDateTime(dt);

		
				// in the case of the overnight session, the start date will be one day higher.. this has to be established in order to create a conceptual calendar day in between
				if(start < end)
					return end.Subtract(start);

				// overnight
				end = end.AddDays(1);
				// Example: 17:00-08:00 moves its end to the next day and returns 15 hours; an
				// empty range has both ends at midnight, lands here too and returns 24 hours.
				return end.Subtract(start);
			}
		}
		
		
		public bool Contains(DateTime time)
		{
			if(IsAllInclusive) return true;
			
			SessionTime stime = new SessionTime(time);
			return Contains(stime);
		}
		
		/// <summary>
		/// Start is inclusive and end exclusive; for overnight 17:00-08:00, 23:00 and 07:59 are
		/// inside while 08:00 and 12:00 are not.
		/// </summary>
		public bool Contains(SessionTime stime)
		{
			if(IsAllInclusive) return true;
			else if(mStartTime <= mEndTime)
			{
				return (stime >= mStartTime) && stime < mEndTime;
			}
			else
			{
				return (stime < mEndTime) || stime >= mStartTime;
			}
		}

		public bool Intersects(SessionTimeRange rng)
		{
			if(IsAllInclusive || rng.IsAllInclusive) return true;
			
			// Two ranges overlap when either one holds an endpoint of the other.
			return Contains(rng.StartTime) || Contains(rng.EndTime) || rng.Contains(mStartTime) || rng.Contains(mEndTime);
		}
		
		/// <summary>
		/// Swapping the ends gives the times the original excludes, e.g. 09:30-16:00 becomes
		/// 16:00-09:30.
		/// </summary>
		public SessionTimeRange Reversed()
		{
			return new SessionTimeRange(mEndTime, mStartTime);
		}
		
		
		// we override equals in case of ranges.
		public bool Equals(SessionTimeRange rng)
		{
			// Compares raw ends, so 08:00-08:00 and 09:00-09:00 differ here even though both are
			// IsEmpty.
			return mStartTime == rng.mStartTime && mEndTime == rng.mEndTime;
		}
		
		public override bool Equals(object obj)
		{
			return (obj is SessionTimeRange) && Equals((SessionTimeRange)obj);
		}
		
		
		public static bool operator == (SessionTimeRange rng1, SessionTimeRange rng2)
		{
			// Casting to object stops this operator calling itself; the same reference or two
			// nulls are equal.
			if((object)rng1 == (object)rng2) // AWESOME ... we get to check if rng1 == null and rng2 == null??
			{
				return true;
			}
			else if((object)rng1 == null || (object)rng2 == null)
			{
				return false;
			}
			
			return rng1.mStartTime == rng2.mStartTime && rng1.mEndTime == rng2.mEndTime;
		}
		
		public static bool operator != (SessionTimeRange rng1, SessionTimeRange rng2)
		{
			return !(rng1 == rng2);
		}

		public override int GetHashCode()
		{
			return mStartTime.GetHashCode() ^ mEndTime.GetHashCode();
		}
		
		public override string ToString()
		{
			return $"{mStartTime}-{mEndTime}";
		}

		public string ToJsonString()
		{
			return $"{mStartTime}-{mEndTime}";
		}

		/// <summary>
		/// The format receives start as {0} and end as {1}, both placed on the current date, and
		/// the result is lowercased; a formatting error is traced and falls back to plain text.
		/// </summary>
		public string ToString(string format)
		{
			try
			{
				if(IsEmpty) return "24 hr (Entire Trade Date)";
				
				DateTime dt1 = mStartTime.ToDateTime(HighResolutionDateTime.Now);
				DateTime dt2 = mEndTime.ToDateTime(HighResolutionDateTime.Now);
				
				return string.Format(format, dt1, dt2).ToLower();
			}
			catch(Exception x)
			{
				Tracing.ErrorTrace("SessionTimeRange.ToString(), format = '{0}', Error: {1}", format, x);
				return ToString().ToLower();
			}
		}
		
		public string Encoded()
		{
			// Writes the eight-digit HHmmHHmm form that the string constructor reads back.
			return string.Format("{0:HHmm}{1:HHmm}", mStartTime.ToDateTime(HighResolutionDateTime.Now), mEndTime.ToDateTime(HighResolutionDateTime.Now));
		}
		
		
		public int CompareTo(SessionTimeRange other)
		{
			// Within the same kind, order is by StartTime only, so ends are never compared.
			if (Equals(other))
			{
				return 0;
			}
			
			if(IsOvernight && !other.IsOvernight)
			{
				return -1;
			}
			else if(!IsOvernight && other.IsOvernight)
			{
				return 1;
			}
			else if(IsOvernight && other.IsOvernight)
			{
				return StartTime.CompareTo(other.StartTime);
			}
			else
			{
				return StartTime.CompareTo(other.StartTime);
			}
		}
	}
}
