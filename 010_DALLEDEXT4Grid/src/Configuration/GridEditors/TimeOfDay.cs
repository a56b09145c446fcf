/*
 * A time of day held as a TimeSpan shorter than one day, plus a flag that marks the instance empty
 * when it was built by default or from invalid input. Encode writes six digits, two each for hour,
 * minute and second, which the string constructor reads back; ToString gives lower-case
 * twelve-hour text. Equality, hashing and the comparison operators look only at hour, minute and
 * second, not at the empty flag, so an empty instance equals a valid midnight. CompareTo is built
 * from == and >.
 */
using System;
using System.Xml.Serialization;


namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
	/// <summary>
	/// Summary description for TimeOfDay.
	/// </summary>
	public class TimeOfDay : IComparable
	{
		private TimeSpan moTimeSpan;
        /// <summary>
        /// Set only by the constructors and read through IsEmpty.
        /// </summary>
        private readonly bool mIsEmpty;

        public bool IsEmpty
        {
            get { return this.mIsEmpty; }
        }
        public TimeOfDay()
        {
            this.moTimeSpan = new TimeSpan(0,0, 0, 0);
            this.mIsEmpty = true;
        }

		
		public TimeOfDay(int hour, int minute, int second)
		{
			// Extra minutes or seconds carry into the hour, so (0, 90, 0) is accepted as 1:30:00.
			// Anything reaching a full day, such as (24, 0, 0), resets to zero and marks the
			// instance empty.
			this.moTimeSpan = new TimeSpan(0, hour, minute, second);
	
			if(this.moTimeSpan.Days > 0)
			{
				this.moTimeSpan = new TimeSpan();
                this.mIsEmpty = true;
                Tracing.ErrorTrace("TimeOfDay(), Class is to hold time of day only.  Days can not be greater then zero.");
            }
            else
            {
                this.mIsEmpty = false;
            }
        }


		/// <summary>
		/// enc must not be null, because its Length is read first. Example: "143005" gives
		/// 14:30:05, while "240000" parses but reaches a whole day and becomes empty.
		/// </summary>
		public TimeOfDay(string enc)
		{
			int nHour = 0;
			int nMinute = 0;
			int nSecond = 0;

			// A wrong length or non-numeric part returns early, leaving the span at zero and
			// marking the instance empty.
			if(enc.Length != 6)
			{
				Tracing.ErrorTrace("TimeOfDay(), Encoding not valid: '{0}'", enc);
				this.mIsEmpty = true;
			    return;
			}

			string shour = enc.Substring(0, 2);
			string sminute = enc.Substring(2, 2);
			string ssecond = enc.Substring(4, 2);

			if(!int.TryParse(shour, out nHour) ||
				!int.TryParse(sminute, out nMinute) ||
				!int.TryParse(ssecond, out nSecond))
			{
                Tracing.ErrorTrace("TimeOfDay(), Encoding not valid: '{0}'", enc);
                this.mIsEmpty = true;
                return;
            }

			this.moTimeSpan = new TimeSpan(0, nHour, nMinute, nSecond);
			if(this.moTimeSpan.Days > 0)
			{
                this.moTimeSpan = new TimeSpan();
                this.mIsEmpty = true;
                Tracing.ErrorTrace("TimeOfDay(), Class is to hold time of day only.  Days can not be greater then zero.");
            }
            else
            {
                this.mIsEmpty = false;
            }

		}



		public int Hour
		{
			get {return this.moTimeSpan.Hours;}
		}

		public int Minute
		{
			get{return this.moTimeSpan.Minutes;}
		}

		public int Second
		{
			get {return this.moTimeSpan.Seconds;}
		}

		public TimeSpan GetTimeSpan()
		{
			return new TimeSpan(this.moTimeSpan.Ticks);
		}


		public override string ToString()
		{
            if (this.IsEmpty)
            {
                return "(empty)";
            }

			// The date parts only satisfy the DateTime constructor; just the time is formatted.
			// Example: 14:30:05 becomes 2:30:05pm, with the designator taken from the current
			// culture before lower-casing.
			DateTime dt = new DateTime(2009, 07,01, this.Hour, this.Minute, this.Second);

			return string.Format("{0:h:mm:sstt}", dt).ToLower();
		}

		public string Encode()
		{
			// Example: 9:05:00 encodes as 090500. An empty instance encodes as 000000, which the
			// string constructor reads back as a non-empty midnight.
			return string.Format("{0:00}{1:00}{2:00}", this.Hour, this.Minute, this.Second);
		}

        #region equality & comparison methods
        #region public instance methods
        public bool Equals(TimeOfDay other)
        {
            // IsEmpty is not compared, so an empty instance and a valid midnight are equal.
            return (object)other != null
                    && this.Hour == other.Hour
                    && this.Minute == other.Minute
                    && this.Second == other.Second;
        }
        #endregion

        #region System.Object overrides
        public override bool Equals(object obj)
        {
            return (obj is TimeOfDay)
                    ? this.Equals((TimeOfDay)obj)
                    : false;
        }

        public override int GetHashCode()
        {
            // Different times can share a hash; for example, 1:02:03 and 2:01:03 both give 1 ^ 2 ^
            // 3.
            return this.Hour.GetHashCode()
                    ^ this.Minute.GetHashCode()
                    ^ this.Second.GetHashCode();
        }
        #endregion

        #region public operators

        public static bool operator ==(TimeOfDay lhs, TimeOfDay rhs)
        {
            // Two nulls are equal. A null left side against a non-null right side is not, and a
            // non-null left side goes through Equals, which returns false for a null right side.
            if ((object)lhs == null)
            {
                return (object)rhs == null;
            }

            return lhs.Equals(rhs);
        }

        public static bool operator !=(TimeOfDay lhs, TimeOfDay rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        /// Neither operand may be null, because both are dereferenced without a check; the same
        /// holds for the other three ordering operators.
        /// </summary>
        public static bool operator >(TimeOfDay lhs, TimeOfDay rhs)
        {
            // ((lhs.Hour > rhs.Hour) || (lhs.Hour == rhs.Hour and lhs.Minute > rhs.Minute) || (lhs.Hour == rhs.Hour and lhs.Minute == rhs.Minute and lhs.Second > rhs.Second))
            return lhs.Hour > rhs.Hour
                || lhs.Hour == rhs.Hour && lhs.Minute > rhs.Minute
                || lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second > rhs.Second;
        }

        public static bool operator <(TimeOfDay lhs, TimeOfDay rhs)
        {
            // ((lhs.Hour < rhs.Hour) || (lhs.Hour == rhs.Hour and lhs.Minute < rhs.Minute) || (lhs.Hour == rhs.Hour and lhs.Minute == rhs.Minute and lhs.Second < rhs.Second))
            return lhs.Hour < rhs.Hour
                || lhs.Hour == rhs.Hour && lhs.Minute < rhs.Minute
                || lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second < rhs.Second;
        }

        public static bool operator >=(TimeOfDay lhs, TimeOfDay rhs)
        {
            // (lhs.Hour > rhs.Hour) or (lhs.Hour == rhs.Hour and lhs.Minute > rhs.Minute) or (lhs.Hour == rhs.Hour and lhs.Minute == rhs.Minute and lhs.Second >= rhs.Second)
            return lhs.Hour > rhs.Hour
                || lhs.Hour == rhs.Hour && lhs.Minute > rhs.Minute
                || lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second >= rhs.Second;
        }

        public static bool operator <=(TimeOfDay lhs, TimeOfDay rhs)
        {
            // (lhs.Hour < rhs.Hour) or (lhs.Hour == rhs.Hour and lhs.Minute < rhs.Minute) or (lhs.Hour == rhs.Hour and lhs.Minute == rhs.Minute and lhs.Second <= rhs.Second)
            return lhs.Hour < rhs.Hour
                || lhs.Hour == rhs.Hour && lhs.Minute < rhs.Minute
                || lhs.Hour == rhs.Hour && lhs.Minute == rhs.Minute && lhs.Second <= rhs.Second;
        }
        #endregion
        #endregion

        #region IComparable

        public int CompareTo(object obj)
        {
            // Anything that is not a TimeOfDay, null included, compares as smaller, so this
            // instance returns 1.
            if (!(obj is TimeOfDay))
            {
                return 1;
            }

            TimeOfDay other = (TimeOfDay)obj;

            // Equal times return 0, later ones 1 and earlier ones -1; for example, 10:00:00
            // against 09:59:59 gives 1.
            if (this == other)
            {
                return 0;
            }

            if (this > other)
            {
                return 1;
            }

            return -1;
        }
        #endregion
    }
}
