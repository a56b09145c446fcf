/*
 * Holds a time of day to whole seconds in three bytes, for session times built from numbers, from
 * a DateTime or from a text encoding, and written back out through ToString or Encoded. The
 * numeric constructors reject out-of-range parts with ArgumentException. The string constructor
 * instead reports bad input through Tracing.ErrorTrace and falls back to zero for any part it
 * cannot read. The Add methods shift the time through a DateTime, so results wrap around midnight,
 * and midnight itself doubles as Empty. Equality, the ordering operators and CompareTo all order
 * by hour, then minute, then second.
 */
using System;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Structure that holds a time.
    /// </summary>
	public struct SessionTime : IComparable
    {
        /// <summary>
        /// The int and DateTime constructors only ever supply values in 0-23 or 0-59, so each part
        /// fits a byte.
        /// </summary>
        private readonly byte mHour;
        private readonly byte mMinute;
        private readonly byte mSecond;

        /// <summary>
        /// An empty SessionTime.
        /// </summary>
        public static SessionTime Empty = new SessionTime(0, 0, 0);

        /// <summary>
        /// Gets the hours.
        /// </summary>
        public int Hour { get { return mHour; } }

        /// <summary>
        /// Gets the minutes.
        /// </summary>
        public int Minute { get { return mMinute; } }

        /// <summary>
        /// Gets the seconds.
        /// </summary>
        public int Second { get { return mSecond; } }

        /// <summary>
        /// Gets the ticks representation of the time.
        /// </summary>
        public long Ticks {
            get {
                // The result is in TimeSpan's 100 ns units since midnight; for example 01:30:00 is
                // 5400 seconds times 10,000,000, which gives 54,000,000,000.
                TimeSpan span = new TimeSpan(mHour, mMinute, mSecond);
                return span.Ticks;
            } 
        }

        /// <summary>
        /// Creates a new SessionTime.
        /// </summary>
        public SessionTime(int hour, int minute, int second)
        {
            if (hour < 0 || hour >23)
                throw (new ArgumentException("Hour must be between 0 and 23.", "hour"));

            if (minute < 0 || minute > 59)
                throw (new ArgumentException("Minute must be between 0 and 59.", "minute"));

            if (second < 0 || second > 59)
                throw (new ArgumentException("Second must be between 0 and 59.", "second"));

            mHour = (byte)hour;
            mMinute = (byte)minute;
            mSecond = (byte)second;
        }

        /// <summary>
        /// Creates a new SessionTime.
        /// </summary>
        public SessionTime(int hour, int minute)
        {
            if (hour < 0 || hour > 23)
                throw (new ArgumentException("Hour must be between 0 and 23.", "hour"));

            if (minute < 0 || minute > 59)
                throw (new ArgumentException("Minute must be between 0 and 59.", "minute"));

            mHour = (byte)hour;
            mMinute = (byte)minute;
            mSecond = 0;
        }

        /// <summary>
        /// Creates a new SessionTime.
        /// </summary>
        public SessionTime(DateTime time)
        {
            // No range checks are needed here because a DateTime's hour, minute and second are
            // already within 0-23 and 0-59; fractions of a second are dropped.
            mHour = (byte)time.Hour;
            mMinute = (byte)time.Minute;
            mSecond = (byte)time.Second;
        }

        /// <summary>
        /// Creates a new SessionTime.
        /// </summary>
        /// <param name="enc">Formatted time string.</param>
		public SessionTime(String enc)
        {
            int hour = 0;
            int minute = 0;
            int second = 0;

            // Text with colons is read as H:M or H:M:S, with any parts beyond the third ignored
            // and missing trailing parts left at zero, so "9:30" gives 09:30:00.
            if (enc.Contains(":"))
            {
                String[] parts = enc.Split(new String[] { ":" }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length > 0)
                {
                    // Leading zeros are trimmed first, so "09" is parsed as "9", while "00"
                    // becomes an empty string, whose failed TryParse still sets the part to 0.
                    Int32.TryParse(parts[0].TrimStart('0'), out hour);
                }
                if (parts.Length > 1)
                {
                    Int32.TryParse(parts[1].TrimStart('0'), out minute);
                }
                if (parts.Length > 2)
                {
                    Int32.TryParse(parts[2].TrimStart('0'), out second);
                }
            }
            else if (enc.Length != 6)
            {
                // Without colons the text must be exactly six characters in the HHMMSS form that
                // Encoded writes; any other length is traced and the time stays 00:00:00.
                Tracing.ErrorTrace("SessionTime(), Encoding not valid: '{0}'", enc);
            }
            else
            {
                String sHr = enc.Substring(0, 2);
                String sMin = enc.Substring(2, 2);
                String sSec = enc.Substring(4, 2);

                // The checks stop at the first pair that fails, and that part and any later ones
                // stay 0, so "09xx00" is traced and gives 09:00:00.
                if (!Int32.TryParse(sHr, out hour) || !Int32.TryParse(sMin, out minute) || !Int32.TryParse(sSec, out second))
                {
                    Tracing.ErrorTrace("SessionTime(), Encoding not valid: '{0}'", enc);
                }
                else
                {
                    if (hour < 0 || hour > 23 || minute < 0 || minute > 59 || second < 0 || second > 59)
                    {
                        Tracing.ErrorTrace("SessionTime(), Encoding not valid: '{0}'", enc);
                    }
                }
            }

            mHour = (byte)hour;
            mMinute = (byte)minute;
            mSecond = (byte)second;
        }

        /// <summary>
        /// Gets new time with seconds added.
        /// </summary>
		public SessionTime AddSeconds(int seconds)
        {
            // Because midnight equals Empty, a midnight value is returned unchanged whatever the
            // offset.
            if (this != SessionTime.Empty)
            {
                // The fixed date only carries the time; adding to it and keeping the time of day
                // wraps past midnight, so 23:59:30 plus 45 seconds becomes 2000-01-02 00:00:15 and
                // yields 00:00:15, and negative offsets wrap backwards.
                DateTime newTime = new DateTime(2000, 1, 1, Hour, Minute, Second);
                newTime = newTime.AddSeconds(seconds);
                return new SessionTime(newTime);
            }

            return SessionTime.Empty;
        }

        /// <summary>
        /// Gets new time with minutes added.
        /// </summary>
        public SessionTime AddMinutes(int minutes)
        {
            if (this != SessionTime.Empty)
            {
                DateTime newTime = new DateTime(2000, 1, 1, Hour, Minute, Second);
                newTime = newTime.AddMinutes(minutes);
                return new SessionTime(newTime);
            }

            return SessionTime.Empty;
        }

        /// <summary>
        /// Gets new time with hours added.
        /// </summary>
        public SessionTime AddHours(int hours)
        {
            if (this != SessionTime.Empty)
            {
                // This wraps the same way as AddSeconds; for example 22:00:00 plus 3 hours gives
                // 01:00:00.
                DateTime newTime = new DateTime(2000, 1, 1, Hour, Minute, Second);
                newTime = newTime.AddHours(hours);
                return new SessionTime(newTime);
            }

            return SessionTime.Empty;
        }

        /// <summary>
        /// Gets the time on the given date.
        /// </summary>
        public DateTime ToDateTime(DateTime date)
        {
            // Only the date part of the argument is used, since its time of day is replaced; the
            // result's Kind is Unspecified.
            return new DateTime(date.Year, date.Month, date.Day, Hour, Minute, Second);
        }

        #region Equality Overrides

        public bool Equals(SessionTime other)
        {
            return mHour == other.mHour && mMinute == other.mMinute && mSecond == other.mSecond;
        }

        public override bool Equals(object obj)
        {
            return obj is SessionTime && Equals((SessionTime)obj);
        }

        public static bool operator ==(SessionTime lhs, SessionTime rhs)
        {
            return lhs.Equals(rhs);
        }

        public static bool operator !=(SessionTime lhs, SessionTime rhs)
        {
            return !lhs.Equals(rhs);
        }

        public static bool operator >(SessionTime lhs, SessionTime rhs)
        {
            // Compares hour first, then minute, then second, so 10:00:00 is greater than 09:59:59.
            return (lhs.Hour > rhs.Hour) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute > rhs.Minute)) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second > rhs.Second));
        }

        public static bool operator <(SessionTime lhs, SessionTime rhs)
        {
            return (lhs.Hour < rhs.Hour) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute < rhs.Minute)) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second < rhs.Second));
        }

        public static bool operator >=(SessionTime lhs, SessionTime rhs)
        {
            return (lhs.Hour > rhs.Hour) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute > rhs.Minute)) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second >= rhs.Second));
        }

        public static bool operator <=(SessionTime lhs, SessionTime rhs)
        {
            return (lhs.Hour < rhs.Hour) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute < rhs.Minute)) ||
                ((lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second <= rhs.Second));
        }

        public override int GetHashCode()
        {
            // Equal times always hash alike, but different times can collide, as 01:02:03 and
            // 03:02:01 both XOR to 0.
            return mHour.GetHashCode() ^ mMinute.GetHashCode() ^ mSecond.GetHashCode();
        }
        #endregion

        /// <summary>
        /// Gets formatted time string.
        /// </summary>
        public override string ToString()
        {
            // Seconds are shown only when non-zero, so 09:30:00 prints "09:30" and 09:30:05 prints
            // "09:30:05".
            if (Second > 0)
                return String.Format("{0:00}:{1:00}:{2:00}", Hour, Minute, Second);
            else
                return String.Format("{0:00}:{1:00}", Hour, Minute);
        }

        /// <summary>
        /// Gets encoded time string.
        /// </summary>
        public string Encoded()
        {
            // The result is always six digits, for example "093005" for 09:30:05, which is the
            // form the string constructor reads in its no-colon branch.
            return String.Format("{0:00}{1:00}{2:00}", Hour, Minute, Second);
        }

        /// <summary>
        /// Gets formatted string.
        /// </summary>
		public String ToString(String format)
        {
            String fmt = String.Empty;

            try
            {
                // The format gets hour, minute and second as arguments 0, 1 and 2, so "{0}h{1:00}"
                // on 09:05:00 gives "9h05"; a bad format is traced and an empty string is returned
                // instead.
                fmt = String.Format(format, Hour, Minute, Second);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("SessionTime.ToString(), Error formatting string: {0}", e);
            }

            return fmt;
        }

        #region IComparable Members

        /// <summary>
        /// Compare this SessionTime to another.
        /// </summary>
        /// <param name="obj">Time to compare.</param>
        /// <returns>Less than 0 if this is time value is less than the other, 0 if equal, and greater than 0
        /// if this time value is greater then the other.</returns>
        public int CompareTo(object obj)
        {
            // Anything that is not a SessionTime, null included, compares as smaller than this
            // value.
            if (!(obj is SessionTime))
                return 1;

            SessionTime val = (SessionTime)obj;

            if (this == val)
                return 0;

            else if (this > val)
                return 1;

            else
                return -1;
        }

        #endregion
    }
}
