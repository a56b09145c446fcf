using Newtonsoft.Json;
using DALLEDEX.T4Chart.ChartDataProvider;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// Item used for reporiting the available data providders.
	/// </summary>
    [JsonObject(MemberSerialization.OptIn)]
	public class DataProviderItem
	{
		/// <summary>
		/// Data provider.
		/// </summary>
		public IChartDataProvider DataProvider { get; }

		/// <summary>
		/// Index alias.
		/// </summary>
		public string Alias { get; }

		/// <summary>
		/// Descriptive name.
		/// </summary>
		public string Description
		{
			// With no provider, as for Empty, the description and so ToString are empty strings.
			get
			{
				if (DataProvider != null)
				{
					return DataProvider.Description;
				}
				else
				{
					return "";
				}
			}
		}

		/// <summary>
		/// The only constructor
		/// </summary>
        public DataProviderItem(string @alias, IChartDataProvider dataProvider)
		{
			Alias = @alias;
			DataProvider = dataProvider;
		}

		/// <summary>
		/// For displayinf in the list or combobox control.
		/// </summary>
		/// <returns>Description of the provider.</returns>
		public override string ToString()
		{
			return Description;
		}

		/// <summary>
		/// Shared instance; ChartAlertConfig omits Input1 and Input2 only when they are this exact
		/// reference.
		/// </summary>
		public static DataProviderItem Empty = new DataProviderItem("", null);
	}
}
