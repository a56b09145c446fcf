/*
 * Holds one immutable set of chart load settings and uses them to put timestamps onto bar
 * boundaries. RoundDownToInterval is the core step. It takes a calendar path for Year, Month and
 * Week intervals. For other time-based intervals it floors the time against a base instant, which
 * is either a fixed midnight on 2000-01-01 or, when AlignToSession is on, the session start on the
 * given trade date. RoundUp, Next, Previous and IntervalsBetween all build on that boundary, and
 * GetTimeSpan supplies the fixed span for the sub-month intervals. Overloads that take a
 * Func<DateTime, DateTime> compute the trade date from the time and then delegate.
 */
using System;
using System.Collections.Generic;
using System.Text;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Every property is get-only and set only in a constructor, so a changed copy comes from With.
    /// The extra-config dictionary is held by reference.
    /// </summary>
    public class DataLoadArgs
    {
        public ChartType ChartType { get; }
        public BarInterval BarInterval { get; }
        public BarRange BarRange { get; }
        public bool CloseWithSettlement { get; }
        public SessionTimeRange Session { get; }
        public bool AlignToSession { get; }
        public bool BreakOnTradingDay { get; }

        public enum IntervalFormatType
        {
            Short,
            Long
        }

        /// <summary>
        /// The presets share these defaults: a Dynamic range, an empty session, and no settlement
        /// close, session alignment or trading-day break. Each preset gets its own empty
        /// extra-config dictionary.
        /// </summary>
        public static readonly DataLoadArgs Bar1Second = new DataLoadArgs(ChartType.Bar, BarInterval.OneSecond, BarRange.Dynamic, false, SessionTimeRange.Empty, false, false, new Dictionary<string, object>());
        public static readonly DataLoadArgs Bar1Day = new DataLoadArgs(ChartType.Bar, BarInterval.OneDay, BarRange.Dynamic, false, SessionTimeRange.Empty, false, false, new Dictionary<string, object>());
        public static readonly DataLoadArgs Bar1Minute = new DataLoadArgs(ChartType.Bar, new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d), BarRange.Dynamic, false, SessionTimeRange.Empty, false, false, new Dictionary<string, object>());
        public static readonly DataLoadArgs Bar15Minute = new DataLoadArgs(ChartType.Bar, new BarInterval(ChartType.Bar, ChartInterval.Minute, 15, 0d), BarRange.Dynamic, false, SessionTimeRange.Empty, false, false, new Dictionary<string, object>());

        /// <summary>
        /// Holds extra key/value settings. Both constructors overwrite this initializer.
        /// GetExConfig falls back to BarInterval's own dictionary for any key missing here.
        /// </summary>
        private readonly Dictionary<string, object> mExConfig = new Dictionary<string, object>();

        /// <summary>
        /// Builds a bar chart with the given interval and the same defaults as the static presets.
        /// </summary>
        public DataLoadArgs(BarInterval barInterval)
        {
            ChartType = ChartType.Bar;
            BarInterval = barInterval;
            BarRange = BarRange.Dynamic;
            CloseWithSettlement = false;
            Session = SessionTimeRange.Empty;
            AlignToSession = false;
            BreakOnTradingDay = false;
            mExConfig = new Dictionary<string, object>();

        }

        /// <summary>
        /// A null exConfig becomes an empty dictionary, so HasExConfig and GetExConfig never read
        /// through null.
        /// </summary>
        public DataLoadArgs(ChartType chartType, BarInterval barInterval, BarRange barRange, bool closeWithSettlement, SessionTimeRange sessionTimeRange, bool alignToSession, bool breakOnTradingDay, Dictionary<string, object> exConfig)
        {
            ChartType = chartType;
            BarInterval = barInterval;
            BarRange = barRange;
            CloseWithSettlement = closeWithSettlement;
            Session = sessionTimeRange;
            AlignToSession = alignToSession;
            BreakOnTradingDay = breakOnTradingDay;
            mExConfig = exConfig ?? new Dictionary<string, object>();
        }

        /// <summary>
        /// Each null argument keeps the current value, so With cannot clear a setting to null.
        /// Passing false for a bool? still overrides the current value. When exConfig is null, the
        /// copy reuses this instance's dictionary object.
        /// </summary>
        public DataLoadArgs With(ChartType? chartType = null, BarInterval barInterval = null, BarRange barRange = null, bool? closeWithSettlement = null, SessionTimeRange sessionTimeRange = null, bool? alignToSession = null, bool? breakOnTradingDay = null, Dictionary<string, object> exConfig = null)
        {
            return new DataLoadArgs(
                chartType: chartType ?? ChartType,
                barInterval: barInterval ?? BarInterval,
                barRange: barRange ?? BarRange,
                closeWithSettlement: closeWithSettlement ?? CloseWithSettlement,
                sessionTimeRange: sessionTimeRange ?? Session,
                alignToSession: alignToSession ?? AlignToSession,
                breakOnTradingDay: breakOnTradingDay ?? BreakOnTradingDay,
                exConfig: exConfig ?? mExConfig);
        }

        /// <summary>
        /// Builds the interval text, a space and the chart type. A non-empty session adds ", " and
        /// the session text, and two backticks before the session text mark AlignToSession.
        /// </summary>
        public string ShortDescr
        {
            get
            {
                var sb = new StringBuilder();
                sb.AppendFormat("{0} {1}", BarInterval.ToString(), ChartType);
                if (!Session.IsEmpty)
                {
                    sb.Append(", ");
                    if (AlignToSession)
                        sb.Append("``");
                    sb.Append(Session.ToString());
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// Counts only this instance's entries. GetExConfig can still find keys in BarInterval's
        /// dictionary while this returns false.
        /// </summary>
        public bool HasExConfig
        {
            get { return mExConfig.Count > 0; }
        }

        /// <summary>
        /// A stored null value and a missing key both come back as null, so callers cannot tell
        /// them apart.
        /// </summary>
        public object GetExConfig(string key)
        {
            object val;
            if (!mExConfig.TryGetValue(key, out val))
            {
                if (!BarInterval.mExConfig.TryGetValue(key, out val))
                {
                    return null;
                }
            }
            return val;
        }

        /// <summary>
        /// Only Bar and HeikenAshi charts with a time-based interval qualify. For every other chart
        /// type, the Round methods return their input unchanged and GetTimeSpan uses
        /// AverageInterval.
        /// </summary>
        public bool IsTimeBased
        {
            get
            {
                if ((ChartType == ChartType.Bar || ChartType == ChartType.HeikenAshi) && BarInterval.IsTimeBased)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Short drops the date for Hour, Minute, Second and the tick intervals. Day, Week and
        /// Month always print the date, and Year prints only the year. Any other interval keeps
        /// "{0}", the DateTime's default text. string.Format is called without a provider, so the
        /// current culture applies.
        /// </summary>
        public string FormatTime(DateTime time, IntervalFormatType fmttyp)
        {
            string fmt = "{0}";
            switch (BarInterval.Interval)
            {
                case ChartInterval.Day:
                    fmt = "{0:MM/dd/yyyy}";
                    break;
                case ChartInterval.Hour:
                    fmt = (fmttyp == IntervalFormatType.Short ? "{0:HH:mm}" : "{0:MM/dd/yyyy HH:mm}");
                    break;
                case ChartInterval.Minute:
                    fmt = (fmttyp == IntervalFormatType.Short ? "{0:HH:mm}" : "{0:MM/dd/yyyy HH:mm}");
                    break;
                case ChartInterval.Month:
                    fmt = "{0:MM/dd/yyyy}";
                    break;
                case ChartInterval.Second:
                    fmt = (fmttyp == IntervalFormatType.Short ? "{0:HH:mm:ss}" : "{0:MM/dd/yyyy HH:mm:ss}");
                    break;
                case ChartInterval.Tick:
                case ChartInterval.TickRange:
                    fmt = (fmttyp == IntervalFormatType.Short ? "{0:HH:mm:ss.fff}" : "{0:MM/dd/yyyy HH:mm:ss.fff}");
                    break;
                case ChartInterval.Week:
                    fmt = "{0:MM/dd/yyyy}";
                    break;
                case ChartInterval.Year:
                    fmt = "{0:yyyy}";
                    break;
            }
            return string.Format(fmt, time);
        }

        /// <summary>
        /// Calls getTradeDate once for each timestamp, then uses the explicit overload.
        /// </summary>
        public int IntervalsBetween(Func<DateTime, DateTime> getTradeDate, DateTime time1, DateTime time2)
        {
            return IntervalsBetween(getTradeDate(time1), time1, getTradeDate(time2), time2);
        }

        /// <summary>
        /// Both times are floored to bar starts first, so a partial bar at either end adds nothing.
        /// The result is negative when time2 is earlier.
        /// </summary>
        public int IntervalsBetween(DateTime tradeDate1, DateTime time1, DateTime tradeDate2, DateTime time2)
        {
            var iTime1 = RoundDownToInterval(tradeDate1, time1);
            var iTime2 = RoundDownToInterval(tradeDate2, time2);

            if (BarInterval.Interval == ChartInterval.Month)
            {
                var year1 = iTime1.Year;
                var year2 = iTime2.Year;
                var month1 = iTime1.Month;
                var month2 = iTime2.Month;
                // Example with a 3-month period, from Nov 2020 to Feb 2021: 12*1 + 2 - 11 = 3, and
                // 3 / 3 = 1. Integer division truncates toward zero.
                return (12 * (year2 - year1) + month2 - month1) / BarInterval.Period;
            }

            if (BarInterval.Interval == ChartInterval.Year)
            {
                return (iTime2.Year - iTime1.Year) / BarInterval.Period;
            }

            iTime1 = RoundDownToInterval(tradeDate1, time1);
            iTime2 = RoundDownToInterval(tradeDate2, time2);
            // Other intervals divide the tick difference by the fixed span. For example, 09:00 to
            // 10:30 with 15-minute bars gives 90 / 15 = 6.
            var diff = iTime2.Subtract(iTime1);
            var span = GetTimeSpan();
            return (int)(diff.Ticks / span.Ticks);
        }

        /// <summary>
        /// Uses the raw times without flooring and returns a fraction. Years use the 365.2425-day
        /// mean Gregorian year, and months use 30.436875 days, which is that year divided by 12.
        /// For a 1-month period, 60.87375 days gives 2.0.
        /// </summary>
        public float IntervalsBetweenF(DateTime time1, DateTime time2)
        {
            if (BarInterval.Interval == ChartInterval.Year)
            {
                return (float)(time2.Subtract(time1).TotalDays / (365.2425 * BarInterval.Period)); // Frequency of Gregorian Year
            }
            else
            {
                if (BarInterval.Interval == ChartInterval.Month)
                {
                    TimeSpan tspan = time2.Subtract(time1);
                    float mdiff = (float)(tspan.TotalDays / (30.436875 * BarInterval.Period));  // Frequency of Gregorian Month
                    return mdiff;
                }
                else
                {
                    var diff = time2.Subtract(time1);
                    var span = GetTimeSpan();
                    return (float)(diff.Ticks / (double)span.Ticks);
                }
            }
        }

        public DateTime RoundToNearestInterval(Func<DateTime, DateTime> getTradeDate, DateTime time)
        {
            return RoundToNearestInterval(getTradeDate(time), time);
        }

        /// <summary>
        /// Despite the name, this returns the floored bar start from RoundDownToInterval, or the
        /// time unchanged when not time based.
        /// </summary>
        public DateTime RoundToNearestInterval(DateTime tradeDate, DateTime time)
        {
            if (!IsTimeBased)
                return time;
            return RoundDownToInterval(tradeDate, time);
        }

        public DateTime RoundUpToInterval(Func<DateTime, DateTime> getTradeDate, DateTime time)
        {
            return RoundUpToInterval(getTradeDate(time), time);
        }

        /// <summary>
        /// A time already on a boundary is returned as is. Otherwise the start of the next bar is
        /// returned. Year, Month and Week add one period to the floor only when the time is
        /// strictly after it.
        /// </summary>
        public DateTime RoundUpToInterval(DateTime tradeDate, DateTime time)
        {
            if (!IsTimeBased)
                return time;

            var result = RoundDownToInterval(tradeDate, time);

            if (BarInterval.Interval == ChartInterval.Year)
            {
                if (time > result)
                    return result.AddYears(BarInterval.Period);
                return result;
            }

            if (BarInterval.Interval == ChartInterval.Month)
            {
                if (time > result)
                    return result.AddMonths(BarInterval.Period);
                return result;
            }

            if (BarInterval.Interval == ChartInterval.Week)
            {
                if (time > result)
                    return result.AddDays(7 * BarInterval.Period);
                else
                    return result;
            }

            // Round up normally but consider session start
            var baseTime = new DateTime(2000, 1, 1, 0, 0, 0, 0);
            // For a bounded session, the base is the session start. That is the trade date, moved
            // back one day for an overnight session, plus StartTime.
            if (AlignToSession && !Session.IsEmpty && !Session.IsAllInclusive)
            {
                var sessionStart = tradeDate.AddDays(Session.IsOvernight ? -1 : 0);
                baseTime = sessionStart.AddTicks(Session.StartTime.Ticks);
            }
            var span = GetTimeSpan();
            // Takes the ceiling of elapsed spans from the base. With 15-minute bars, a session
            // start of 08:30 and a time of 09:10: 40 / 15 = 2.67, which rounds up to 3, giving
            // 09:15. Unlike RoundDown, there is no early return here for daily bars.
            var adjTime = new DateTime(baseTime.Ticks + (long)(Math.Ceiling(((double)time.Ticks - (double)baseTime.Ticks) / span.Ticks) * span.Ticks));
            return adjTime;
        }

        public DateTime RoundDownToInterval(Func<DateTime, DateTime> getTradeDate, DateTime time)
        {
            return RoundDownToInterval(getTradeDate(time), time);
        }

        /// <summary>
        /// All other rounding, stepping and counting methods start from this floor, so a change
        /// here changes them all.
        /// </summary>
        public DateTime RoundDownToInterval(DateTime tradeDate, DateTime time)
        {
            if (!IsTimeBased)
                return time;

            if (BarInterval.Interval == ChartInterval.Year)
            {
                // Counts whole periods from BarInterval.BaseTime's year. With base 2000, period 5
                // and time 2023: 23 % 5 = 3, giving 2020-01-01.
                return new DateTime(time.Year - (time.Year - BarInterval.BaseTime.Year) % BarInterval.Period, 1, 1, 0, 0, 0);
            }

            if (BarInterval.Interval == ChartInterval.Month)
            {
                // Months since the base month set the phase. With base Jan 2000, period 3 and time
                // Aug 2023: diff = 283, and 283 % 3 = 1, so Aug 1 minus one month gives Jul 1
                // 2023.
                var diff = 12 * (time.Year - BarInterval.BaseTime.Year) + time.Month - BarInterval.BaseTime.Month;
                var tmpTime = new DateTime(time.Year, time.Month, 1, 0, 0, 0);
                return tmpTime.AddMonths(-(diff % BarInterval.Period));
            }

            if (BarInterval.Interval == ChartInterval.Week)
            {
                // Both the base and the time are moved to a Monday first, so the modulo steps in
                // whole weeks from the base's Monday.
                var baseTime = RoundToWeek(BarInterval.BaseTime);
                time = RoundToWeek(time);
                var span = new TimeSpan(7, 0, 0, 0, 0);
                var result = time.AddTicks(-((time.Ticks - baseTime.Ticks) % (span.Ticks * BarInterval.Period)));
                return result;
            }

            // round normally but consider session start
            var baseTime2 = new DateTime(2000, 1, 1, 0, 0, 0, 0);
            if (AlignToSession && !Session.IsEmpty && !Session.IsAllInclusive)
            {
                var sessionStart = tradeDate.AddDays(Session.IsOvernight ? -1 : 0);
                baseTime2 = sessionStart.AddTicks(Session.StartTime.Ticks);
                // With alignment, any interval of a day or longer starts exactly at the session
                // start, whatever the time of day.
                if (BarInterval >= BarInterval.OneDay)
                {
                    return baseTime2;
                }
            }
            var span2 = GetTimeSpan();
            // Takes the floor of elapsed spans from the base. With 15-minute bars from 08:30, a
            // time of 09:10 gives 2.67, which floors to 2, giving 09:00.
            var adjTime = new DateTime(baseTime2.Ticks + (long)(Math.Floor(((double)time.Ticks - (double)baseTime2.Ticks) / span2.Ticks) * span2.Ticks));
            return adjTime;
        }

        [Obsolete("Just use the DateTime.Date property.")]
        public DateTime RoundToDate(DateTime time)
        {
            return time.Date;
        }

        /// <summary>
        /// Moves Monday to Friday back to that week's Monday and Saturday or Sunday forward to the
        /// next Monday, and drops the time of day. For example, a Saturday moves ahead 2 days.
        /// </summary>
        public DateTime RoundToWeek(DateTime time)
        {
            int adjust = 0;
            switch (time.DayOfWeek)
            {
                case DayOfWeek.Saturday:
                    adjust += 2;
                    break;

                case DayOfWeek.Sunday:
                    adjust += 1;
                    break;

                case DayOfWeek.Monday:
                    break;

                case DayOfWeek.Tuesday:
                    adjust -= 1;
                    break;

                case DayOfWeek.Wednesday:
                    adjust -= 2;
                    break;

                case DayOfWeek.Thursday:
                    adjust -= 3;
                    break;

                case DayOfWeek.Friday:
                    adjust -= 4;
                    break;
            }
            var result = new DateTime(time.Year, time.Month, time.Day, 0, 0, 0);
            result = result.AddDays(adjust);
            return result;
        }

        public DateTime GetNextIntervalTime(Func<DateTime, DateTime> getTradeDate, DateTime time)
        {
            return GetNextIntervalTime(getTradeDate(time), time);
        }

        /// <summary>
        /// Steps one period from the floored bar start. Calendar intervals use AddYears, AddMonths
        /// or AddDays, so the lengths of months and years follow DateTime's rules.
        /// </summary>
        public DateTime GetNextIntervalTime(DateTime tradeDate, DateTime time)
        {
            var currentTime = RoundDownToInterval(tradeDate, time);

            if (BarInterval.Interval == ChartInterval.Year)
            {
                return currentTime.AddYears(BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Month)
            {
                return currentTime.AddMonths(BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Week)
            {
                return currentTime.AddDays(7 * BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Day)
            {
                return currentTime.AddDays(BarInterval.Period);
            }

            var span = GetTimeSpan();

            return currentTime.Add(span);
        }

        /// <summary>
        /// Mirrors GetNextIntervalTime, stepping back one period from the floored bar start.
        /// </summary>
        public DateTime GetPreviousIntervalTime(DateTime tradeDate, DateTime time)
        {
            var currentTime = RoundDownToInterval(tradeDate, time);

            if (BarInterval.Interval == ChartInterval.Year)
            {
                return currentTime.AddYears(-BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Month)
            {
                return currentTime.AddMonths(-BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Week)
            {
                return currentTime.AddDays(-7 * BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Day)
            {
                return currentTime.AddDays(-BarInterval.Period);
            }

            var span = GetTimeSpan();

            return currentTime.Subtract(span);
        }

        /// <summary>
        /// Does not floor the time first, and n may be negative. With a 2-month period and n = 3,
        /// this is AddMonths(6), which clamps the day to the end of a shorter month.
        /// </summary>
        public DateTime AddIntervals(DateTime time, int n)
        {

            if (BarInterval.Interval == ChartInterval.Year)
            {
                return time.AddYears(n * BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Month)
            {
                return time.AddMonths(n * BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Week)
            {
                return time.AddDays(7 * n * BarInterval.Period);
            }
            if (BarInterval.Interval == ChartInterval.Day)
            {
                return time.AddDays(n * BarInterval.Period);
            }
            return time.AddTicks(GetTimeSpan().Ticks * n);
        }

        /// <summary>
        /// Year, Week and Day add whole units, then the fraction. C#'s % keeps the sign, so n =
        /// -1.5 years gives -1 year and -182 days.
        /// </summary>
        public DateTime AddIntervals(DateTime time, float n)
        {

            if (BarInterval.Interval == ChartInterval.Year)
            {
                n *= BarInterval.Period;
                int years = (int)Math.Floor(Math.Abs(n)) * (n < 0 ? -1 : 1);
                double frac = n % 1;
                return time.AddYears(years).AddDays((int)(365.2425 * frac));
            }

            // Months convert entirely to average-month days, truncated to whole days, so n = 1
            // adds 30 days.
            if (BarInterval.Interval == ChartInterval.Month)
            {
                n *= BarInterval.Period;
                return time.AddDays((int)(30.436875 * n));
            }

            if (BarInterval.Interval == ChartInterval.Week)
            {
                var span = new TimeSpan(7, 0, 0, 0);
                n *= BarInterval.Period;
                int days = (int)Math.Floor(Math.Abs(n)) * (n < 0 ? -1 : 1);
                double frac = n % 1;
                return time.AddDays(7 * days).AddTicks((long)(frac * span.Ticks));
            }

            if (BarInterval.Interval == ChartInterval.Day)
            {
                var span = new TimeSpan(1, 0, 0, 0);
                n *= BarInterval.Period;
                int days = (int)Math.Floor(Math.Abs(n)) * (n < 0 ? -1 : 1);
                double frac = n % 1;
                return time.AddDays(days).AddTicks((long)(frac * span.Ticks));
            }

            return time.AddTicks((long)(GetTimeSpan().Ticks * (double)n));
        }

        /// <summary>
        /// Second, Minute, Hour, Day and Week scale by Period. Any other time-based interval
        /// returns TimeSpan.Zero, which is why callers branch on Month and Year first.
        /// </summary>
        private TimeSpan GetTimeSpan()
        {
            if (!IsTimeBased)
                return BarInterval.AverageInterval;
            var timespan = TimeSpan.Zero;
            switch (BarInterval.Interval)
            {
                case ChartInterval.Second:
                    timespan = new TimeSpan(0, 0, BarInterval.Period);
                    break;
                case ChartInterval.Minute:
                    timespan = new TimeSpan(0, BarInterval.Period, 0);
                    break;
                case ChartInterval.Hour:
                    timespan = new TimeSpan(BarInterval.Period, 0, 0);
                    break;
                case ChartInterval.Day:
                    timespan = new TimeSpan(BarInterval.Period, 0, 0, 0, 0);
                    break;
                case ChartInterval.Week:
                    timespan = new TimeSpan(BarInterval.Period * 7, 0, 0, 0, 0);
                    break;
                default:
                    break;
            }
            return timespan;
        }

        /// <summary>
        /// Ignores BarRange, CloseWithSettlement and the extra config, so instances that differ
        /// only in those compare equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            var other = obj as DataLoadArgs;
            if (other == null) return false;
            if (ChartType != other.ChartType) return false;
            if (BarInterval != other.BarInterval) return false;
            if (Session != other.Session) return false;
            if (AlignToSession != other.AlignToSession) return false;
            if (BreakOnTradingDay != other.BreakOnTradingDay) return false;
            return true;
        }

        public override int GetHashCode()
        {
            // Starts from the FNV offset basis and prime, and multiplies then XORs in the same
            // five fields that Equals compares.
            const int p = 16777619;
            var hash = unchecked((int)(2166136261));
            hash = (hash * p) ^ ChartType.GetHashCode();
            hash = (hash * p) ^ BarInterval.GetHashCode();
            hash = (hash * p) ^ Session.GetHashCode();
            hash = (hash * p) ^ AlignToSession.GetHashCode();
            hash = (hash * p) ^ BreakOnTradingDay.GetHashCode();
            return hash;
        }
    }
}
