/*
 * Immutable time-stamped value with its data index, all set once in the constructor.
 */
using System;
using DALLEDEX.Plugin.Chart.DataProvider;

namespace DALLEDEX.Plugin.Chart
{
	public class DataPoint : IDataPoint
	{
		public DateTime Time { get; }

		public double Value { get; }

		public int DataIndex { get; }

	    public DataPoint(DateTime time, double value, int dataIndex)
		{
			this.Time = time;
			this.Value = value;
			this.DataIndex = dataIndex;
		}
	}
}
