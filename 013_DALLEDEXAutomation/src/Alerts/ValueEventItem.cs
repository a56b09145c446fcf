using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using DALLEDEX.Automation.TaskDef.Triggers;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// The compare event of a chart alert: how value 1 is compared with value 2, with its display
	/// text, as DataProviderValueItem is for the values.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	public class ValueEventItem
    {
		/// <summary>
		/// The comparison that triggers the alert.
		/// </summary>
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public ComparisonTriggerDef.ValueCompare Compare { get; }

		/// <summary>
		/// Descriptive name.
		/// </summary>
		[JsonProperty()]
		public string Description { get; }

		[JsonConstructor]
		public ValueEventItem(ComparisonTriggerDef.ValueCompare compare, string description)
		{
			Compare = compare;
			Description = description;
		}

		/// <summary>
		/// For displaying in the list or combobox control.
		/// </summary>
		public override string ToString()
		{
			return Description;
		}

		/// <summary>
		/// Has no initializer, so it is null, and ChartAlertConfig.Event starts as null.
		/// </summary>
		public static ValueEventItem Empty;
    }
}
