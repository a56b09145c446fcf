using System;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Where a drawing object is fixed on the chart: a bar time, an offset in (fractional)
    /// intervals from that bar, and a value on the value scale.
    /// </summary>
    public class AnchorPoint
    {
        public AnchorPoint(DateTime time, float offset, double value)
        {
            Time = time;
            Offset = offset;
            Value = value;
        }

        public DateTime Time { get; }
        public float Offset { get; }
        public double Value { get; }

        public override string ToString()
        {
            return string.Format("{0:MM/dd/yyyy HH:mm:ss}{1:+0.##;-0.##;#}, {2}", Time, Offset, Value);
        }
    }

    /// <summary>
    /// A position on the time scale: a bar time and an offset in intervals from it.
    /// </summary>
    public struct TimePos
    {
        public TimePos(DateTime time, float offset)
        {
            Time = time;
            Offset = offset;
        }

        public DateTime Time { get; }
        public float Offset { get; }
    }
}
