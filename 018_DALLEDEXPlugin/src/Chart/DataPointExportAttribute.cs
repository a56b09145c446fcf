/*
 * Attributes that tag study classes and their properties for export. DataPointExportAttribute
 * carries a series name; DataValueExportAttribute carries a field name and the display options
 * that ChartStudy.GetSummaries reads.
 */
using System;

namespace DALLEDEX.Plugin.Chart
{
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    public class DataPointExportAttribute : Attribute
    {
        public string SeriesName { get; }

        public DataPointExportAttribute(string name)
        {
            this.SeriesName = name;
        }
    }
	
	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field, Inherited = true, AllowMultiple = true)]
	public class DataValueExportAttribute : Attribute
	{
		public string Name { get; }
		public bool IsPrimary { get; set; } = false;

		/// <summary>
		/// When empty, the summary falls back to two decimals.
		/// </summary>
		public string FormatString { get; set; } = string.Empty;

		// If not set, the value will be treated as a decimal
		public bool IsMarketPrice { get; set; } = false;

		public DataValueExportAttribute(string name)
		{
			this.Name = name;
		}
	}
}
