using System;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// The size of one bar: an interval kind (tick, volume, Renko, minute, day…) times a period,
    /// a base price for price-built bars (Renko, Point and Figure), and extra settings (ExConfg:
    /// BaseInterval, RenkoPriceType, PriceType, PointAndFigureReversalSize). Immutable; the
    /// Renko/P&amp;F editors build a new one with MergeExConfig.
    /// Equality and order look at interval, period and base price (not at the chart type, so a
    /// Renko chart's 1-tick base interval equals OneTick); time-based intervals order by length,
    /// after all the others.
    /// </summary>
    public class BarInterval : IComparable<BarInterval>, IComparable
    {
        public static readonly BarInterval OneTick = new BarInterval(ChartType.Bar, ChartInterval.Tick, 1, 0d);
        public static readonly BarInterval OneSecond = new BarInterval(ChartType.Bar, ChartInterval.Second, 1, 0d);
        public static readonly BarInterval OneHour = new BarInterval(ChartType.Bar, ChartInterval.Hour, 1, 0d);
        public static readonly BarInterval OneDay = new BarInterval(ChartType.Bar, ChartInterval.Day, 1, 0d);

        /// <summary>
        /// Start of the period count for multi-week, month and year bars.
        /// </summary>
        private static readonly DateTime DefaultBaseTime = new DateTime(2000, 1, 3);

        internal readonly Dictionary<string, object> mExConfig;

        public BarInterval(ChartType chartType, ChartInterval interval, int period, double basePrice)
            : this(chartType, interval, period, basePrice, (Dictionary<string, object>)null)
        {
        }

        public BarInterval(ChartType chartType, ChartInterval interval, int period, params KeyValuePair<string, object>[] exConfig)
            : this(chartType, interval, period, 0d, MergeExConfig(null, exConfig))
        {
        }

        public BarInterval(ChartType chartType, ChartInterval interval, int period, double basePrice, Dictionary<string, object> exConfig)
        {
            ChartType = chartType;
            Interval = interval;
            Period = Math.Max(1, period);
            BasePrice = basePrice;
            BaseTime = DefaultBaseTime;
            mExConfig = exConfig != null ? new Dictionary<string, object>(exConfig) : new Dictionary<string, object>();
        }

        public ChartType ChartType { get; }
        public ChartInterval Interval { get; }
        public int Period { get; }
        public double BasePrice { get; }
        public DateTime BaseTime { get; }

        /// <summary>
        /// The measured average bar length, set by the time scale for intervals that are not
        /// time-based (until then one minute, the time scale's own fallback).
        /// </summary>
        public TimeSpan AverageInterval { get; set; } = TimeSpan.FromMinutes(1);

        public bool IsTimeBased
        {
            get { return Interval >= ChartInterval.Second; }
        }

        /// <summary>
        /// A copy of the extra settings.
        /// </summary>
        public Dictionary<string, object> ExConfg
        {
            get { return new Dictionary<string, object>(mExConfig); }
        }

        public object GetExConfig(string key)
        {
            object val;
            return mExConfig.TryGetValue(key, out val) ? val : null;
        }

        /// <summary>
        /// A copy of exConfig (which may be null) with the given values set.
        /// </summary>
        public static Dictionary<string, object> MergeExConfig(Dictionary<string, object> exConfig, params KeyValuePair<string, object>[] values)
        {
            var result = exConfig != null ? new Dictionary<string, object>(exConfig) : new Dictionary<string, object>();
            if (values != null)
                foreach (var kv in values)
                    result[kv.Key] = kv.Value;
            return result;
        }

        /// <summary>
        /// Nominal length of a time-based bar (a month counts 30 days, a year 365).
        /// </summary>
        private TimeSpan NominalLength
        {
            get
            {
                switch (Interval)
                {
                    case ChartInterval.Second: return TimeSpan.FromSeconds(Period);
                    case ChartInterval.Minute: return TimeSpan.FromMinutes(Period);
                    case ChartInterval.Hour: return TimeSpan.FromHours(Period);
                    case ChartInterval.Day: return TimeSpan.FromDays(Period);
                    case ChartInterval.Week: return TimeSpan.FromDays(7 * Period);
                    case ChartInterval.Month: return TimeSpan.FromDays(30 * Period);
                    case ChartInterval.Year: return TimeSpan.FromDays(365 * Period);
                    default: return TimeSpan.Zero;
                }
            }
        }

        public int CompareTo(BarInterval other)
        {
            if (ReferenceEquals(other, null)) return 1;
            if (IsTimeBased != other.IsTimeBased) return IsTimeBased ? 1 : -1;
            if (IsTimeBased)
            {
                int c = NominalLength.CompareTo(other.NominalLength);
                if (c != 0) return c;
            }
            else if (Interval != other.Interval)
            {
                return Interval.CompareTo(other.Interval);
            }
            int p = Period.CompareTo(other.Period);
            return p != 0 ? p : BasePrice.CompareTo(other.BasePrice);
        }

        int IComparable.CompareTo(object obj)
        {
            return CompareTo(obj as BarInterval);
        }

        public override bool Equals(object obj)
        {
            var other = obj as BarInterval;
            return !ReferenceEquals(other, null) && Interval == other.Interval && Period == other.Period && BasePrice == other.BasePrice;
        }

        public override int GetHashCode()
        {
            return ((int)Interval * 397) ^ Period ^ BasePrice.GetHashCode();
        }

        public static bool operator ==(BarInterval a, BarInterval b)
        {
            return ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.Equals(b);
        }

        public static bool operator !=(BarInterval a, BarInterval b) { return !(a == b); }
        public static bool operator <(BarInterval a, BarInterval b) { return Compare(a, b) < 0; }
        public static bool operator >(BarInterval a, BarInterval b) { return Compare(a, b) > 0; }
        public static bool operator <=(BarInterval a, BarInterval b) { return Compare(a, b) <= 0; }
        public static bool operator >=(BarInterval a, BarInterval b) { return Compare(a, b) >= 0; }

        private static int Compare(BarInterval a, BarInterval b)
        {
            if (ReferenceEquals(a, null)) return ReferenceEquals(b, null) ? 0 : -1;
            return a.CompareTo(b);
        }

        private static string UnitName(ChartInterval interval, bool shortForm)
        {
            if (shortForm)
            {
                switch (interval)
                {
                    case ChartInterval.Tick: return "T";
                    case ChartInterval.TickRange: return "TR";
                    case ChartInterval.Volume: return "V";
                    case ChartInterval.Renko: return "R";
                    case ChartInterval.PointAndFigure: return "PF";
                    case ChartInterval.Second: return "s";
                    case ChartInterval.Minute: return "m";
                    case ChartInterval.Hour: return "h";
                    case ChartInterval.Day: return "D";
                    case ChartInterval.Week: return "W";
                    case ChartInterval.Month: return "M";
                    case ChartInterval.Year: return "Y";
                }
            }
            switch (interval)
            {
                case ChartInterval.TickRange: return "Tick Range";
                case ChartInterval.PointAndFigure: return "Point and Figure";
                default: return interval.ToString();
            }
        }

        /// <summary>
        /// "15 Minute", or "15m" in the short form.
        /// </summary>
        public string ToString(bool shortForm)
        {
            return shortForm ? Period + UnitName(Interval, true) : Period + " " + UnitName(Interval, false);
        }

        public override string ToString()
        {
            return ToString(false);
        }
    }
}
