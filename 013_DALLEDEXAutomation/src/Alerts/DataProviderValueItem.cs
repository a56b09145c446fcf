using System.ComponentModel;
using DALLEDEX.T4Chart.ChartDataProvider;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// Item used for reporiting the available data values.
	/// </summary>
	public class DataProviderValueItem
	{
		/// <summary>
		/// Name of the value.
		/// </summary>
		public string Name { get; }

		/// <summary>
		/// Descriptive name.
		/// </summary>
		public string Description { get; }

		/// <summary>
		/// The only constructor
		/// </summary>
		public DataProviderValueItem(string name, string descr)
		{
			Name = name;
			Description = descr;
		}

		/// <summary>
		/// For displayinf in the list or combobox control.
		/// </summary>
		/// <returns>Description of the provider.</returns>
		public override string ToString()
		{
			// Shows Description, which is null if the item was built with a null description.
			return Description;
		}

		/// <summary>
		/// Shared instance; ChartAlertConfig omits Value1 and Value2 only when they are this exact
		/// reference.
		/// </summary>
		public static DataProviderValueItem Empty = new DataProviderValueItem("", "");
	}
}
