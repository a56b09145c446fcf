/*
 * Pairs a trading date with a session time range as a value type for profiling, with equality on
 * both fields, a matching hash, ordering by date then session, and a date-plus-session text form;
 * the static helpers compare and search arrays using that same equality.
 */
using System;

namespace DALLEDEX.T4Chart.MarketProfile
{
	/// <summary>
	/// Specifies a session to be profiled.
	/// </summary>
	class ProfileSession :
		IComparable<ProfileSession>
	{
		private DateTime mTradeDate;
		private SessionTimeRange mSession;

		public ProfileSession(DateTime tradedate, SessionTimeRange session)
		{
			mTradeDate = tradedate;
			mSession = session;
		}
		/// <summary>
		/// Date of the trading session
		/// </summary>
		public DateTime TradeDate{
			get{
				return mTradeDate;
			}
		}
		/// <summary>
		/// The session time range
		/// </summary>
		public SessionTimeRange Session{
			get{
				return mSession;
			}
		}
		/// <summary>
		/// The other instance must be non-null, because its fields are read directly.
		/// </summary>
		public bool Equals(ProfileSession other)
		{
			return this.mTradeDate.Equals(other.mTradeDate)
				&& this.mSession.Equals(other.mSession);
		}
        public override bool Equals(object obj)
        {
            return (obj is ProfileSession) && Equals((ProfileSession)obj);
        }
        public override int GetHashCode()
        {
            // XOR of both hashes, so instances that are equal under Equals always hash alike.
            return mTradeDate.GetHashCode() ^ mSession.GetHashCode();
        }
		public override string ToString()
		{
			return string.Format("{0:MM/dd/yyyy} {1}", mTradeDate, mSession.ToString());
		}
		public int CompareTo(ProfileSession other)
		{
			// Reference identity or value equality returns 0; otherwise the trade date decides,
			// and only on the same date does the session order apply.
			if (this == other || Equals(other))
				return 0;
			int c = mTradeDate.CompareTo(other.mTradeDate);
			if (c == 0)
				return mSession.CompareTo(other.mSession);
			return c;
		}
        /// <summary>
        /// Order-sensitive: the same sessions in a different order compare unequal, and two empty
        /// arrays compare equal.
        /// </summary>
        public static bool AreProfileSessionsEqual(ProfileSession[] psessionsa, ProfileSession[] psessionsb)
        {
            if (psessionsa.Length != psessionsb.Length)
                return false;
            for (int i = 0; i < psessionsa.Length; i++)
            {
                if (!psessionsa[i].Equals(psessionsb[i]))
                    return false;
            }
            return true;
        }
        /// <summary>
        /// A linear scan using Equals, so an empty array gives false.
        /// </summary>
        public static bool ProfileSessionsContains(ProfileSession[] psessions, ProfileSession psess)
        {
            for (int i = 0; i < psessions.Length; i++)
            {
                if (psessions[i].Equals(psess))
                    return true;
            }
            return false;
        }
	}
}
