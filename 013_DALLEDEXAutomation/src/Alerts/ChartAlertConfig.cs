using System;
using System.ComponentModel;
using DALLEDEX.Automation.TaskDef.Triggers;
using DALLEDEX.T4Grid.Configuration;
using Newtonsoft.Json;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// Alert configurable settings.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	[Configurable("Chart Alert Config", "User chart alert configurable settings.")]
	public class ChartAlertConfig : IConfigurable
	{
		#region data members
		/// <summary>
		/// New GUID per instance and not saved, so the id changes on every load.
		/// </summary>
		readonly string mConfigId = Guid.NewGuid().ToString();
		#endregion data members
		#region serializable data properties
		/// <summary>
		/// The exchange ID for the market we are watching.
		/// </summary>
		[JsonProperty()]
		public string ExchangeID { get; set; } = "";

		/// <summary>
		/// The contract ID for the market we are watching.
		/// </summary>
		[JsonProperty()]
		public string ContractID { get; set; } = "";

		/// <summary>
		/// The market ID we are watching.
		/// </summary>
		[JsonProperty()]
		public string MarketID { get; set; } = "";

		/// <summary>
		/// If the alert is on the delayed market.
		/// </summary>
		[DefaultValue(false)]
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public bool Delayed { get; set; } = false;

		#region value 1 properties
		/// <summary>
		/// The market providing the value.
		/// </summary>
		[PropertyConfig("Input",
			"The object providing the values for the first value.",
			CustomGroup ="Value 1")
		]
		[JsonProperty()]
		public DataProviderItem Input1 { get; set; } = DataProviderItem.Empty;

		/// <summary>
		/// The value to watch.
		/// </summary>
		[PropertyConfig("Value",
			"The first value to watch.",
			CustomEditor="Input1ValueCombo",
			CustomGroup="Value 1")
		]
		[JsonProperty()]
		public DataProviderValueItem Value1 { get; set; } = DataProviderValueItem.Empty;
		#endregion value 1 properties
		#region event properties
		/// <summary>
		/// Value comparison event.
		/// </summary>
		[PropertyConfig("When",
			"How to compare value 1 to value 2 to trigger the alert.",
			CustomGroup ="Event")
		]
		[JsonProperty()]
		public ValueEventItem Event { get; set; } = ValueEventItem.Empty;
		#endregion event properties
		#region value 2 properties
		/// <summary>
		/// The market providing the value.
		/// </summary>
		[PropertyConfig("Input",
			"The object providing the values for the second value.",
			CustomGroup = "Value 2")
		]
		[JsonProperty()]
		public DataProviderItem Input2 { get; set; } = DataProviderItem.Empty;

		/// <summary>
		/// The value to watch.
		/// </summary>
		[PropertyConfig("Value",
			"The second value to watch.",
			CustomEditor = "Input2ValueCombo",
			CustomGroup = "Value 2")
		]
		[JsonProperty()]
		public DataProviderValueItem Value2 { get; set; } = DataProviderValueItem.Empty;
		#endregion value 2 properties
		#endregion serializable data properties
		#region public serialization methods special serialize methods
		/// <summary>
		/// These compare by reference with the shared Empty instances, because the shown item types
		/// do not override equality. A separate item with blank values is still written.
		/// </summary>
		public bool ShouldSerializeInput1() => Input1 != DataProviderItem.Empty;
		public bool ShouldSerializeValue1() => Value1 != DataProviderValueItem.Empty;
		/// <summary>
		/// ValueEventItem.Empty has no initializer, so Event starts as null and is written only
		/// once it is set to an instance.
		/// </summary>
		public bool ShouldSerializeEvent() => Event != ValueEventItem.Empty;
		public bool ShouldSerializeInput2() => Input2 != DataProviderItem.Empty;
		public bool ShouldSerializeValue2() => Value2 != DataProviderValueItem.Empty;
		#endregion public serialization methods special serialize methods
		#region IConfigurable Members
		/// <summary>
		/// Property grid object name.
		/// </summary>
		public string ObjectName
		{
			get { return "Chart Alert"; }
		}

		/// <summary>
		/// Unique object id
		/// </summary>
		public string ObjectId
		{
			get { return mConfigId; }
		}

		/// <summary>
		/// The configurables category.
		/// </summary>
		public string Category
		{
			// Same category as MarketAlertConfig and AlertDetailConfig.
			get { return "Alert Details"; }
		}

		/// <summary>
		/// Property grid call to see what property to filter out.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			// Nothing is hidden or disabled; every value shows whatever the inputs are.
			return false;
		}

		/// <summary>
		/// Call to see if a property is enabled.
		/// </summary>
		/// <param name="propertyname">Property name.</param>
		/// <returns>Enalbed boolean.</returns>
		public bool IsEnabled(string propertyname)
		{
			return true;
		}
		#endregion IConfigurable Members
	}
}
