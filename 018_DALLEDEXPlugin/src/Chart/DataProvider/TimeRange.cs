using System;

namespace DALLEDEX.Plugin.Chart.DataProvider
{
    /// <summary>
    /// A span of time handed to IDataSource.GetPointsBetween (the plug-in side's copy of the
    /// chart's TimeRange: start and end time, both taken as given).
    /// </summary>
    public class TimeRange
    {
        public static readonly TimeRange Empty = new TimeRange();

        private bool mIsEmpty = true;

        public TimeRange()
        {
        }

        public TimeRange(DateTime time) : this(time, time)
        {
        }

        public TimeRange(DateTime starttime, DateTime endtime)
        {
            StartTime = starttime;
            EndTime = endtime;
            mIsEmpty = false;
        }

        public bool IsEmpty { get { return mIsEmpty; } }
        public DateTime StartTime { get; } = DateTime.MinValue;
        public DateTime EndTime { get; } = DateTime.MinValue;

        public override string ToString()
        {
            return IsEmpty ? "[empty]" : string.Format("[{0} - {1}]", StartTime, EndTime);
        }
    }
}
