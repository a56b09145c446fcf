/*
 * Defines one automation task and converts it to and from JSON. A task carries an ID, a type, an
 * extra key/value map and optional market, chart and alert-detail configs. FromJSON and ToJson
 * both take their settings from GetJsonSerializerSettings, so text written by one reads back
 * through the other, with enums as names and null members left out. GetDescription picks its text
 * by TaskType, and ToString returns the same text.
 */
using System.Collections.Generic;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using DALLEDEX.Automation.Alerts;

namespace DALLEDEX.Automation.TaskDef
{
	public class AutomationTaskDef
	{
		/// <summary>
		/// Builds new settings on each call. Nulls are skipped, no type-name metadata is written or
		/// read, and every enum is written by name, so TaskType comes out as "Market" rather than
		/// as a number.
		/// </summary>
		public static JsonSerializerSettings GetJsonSerializerSettings()
		{
			JsonSerializerSettings jsonSerializerSettings = new JsonSerializerSettings();
			jsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore;
			jsonSerializerSettings.TypeNameHandling = TypeNameHandling.None;
			jsonSerializerSettings.Converters = new List<JsonConverter>
			{
				new StringEnumConverter()
			};
			return jsonSerializerSettings;
		}

		public static AutomationTaskDef FromJSON(string json)
		{
			// Uses the same settings as ToJson, so enum names that ToJson writes parse back here.
			AutomationTaskDef result = JsonConvert.DeserializeObject<AutomationTaskDef>(json, GetJsonSerializerSettings());
			return result;
		}

		/// <summary>
		/// The property has no setter but starts initialized, so it is never null and Json.NET
		/// fills this existing dictionary in place on deserialization.
		/// </summary>
		public Dictionary<string, string> ExConfig { get; } = new Dictionary<string, string>();

		/// <summary>
		/// IgnoreAndPopulate with a null default means a null config is left out of the JSON, and a
		/// config absent from the JSON stays null.
		/// </summary>
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		[DefaultValue(null)]
		public MarketAlertConfig MarketAlertConfig { get; set; } = null;

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		[DefaultValue(null)]
		public ChartAlertConfig ChartAlertConfig { get; set; } = null;

		/// <summary>
		/// Lets code set ID and type directly; Json.NET uses the parameterless constructor below
		/// and then sets properties.
		/// </summary>
		public AutomationTaskDef(string taskID, AutomationTaskType taskType)
		{
			TaskID = taskID;
			TaskType = taskType;
		}

		public AutomationTaskDef()
		{
		}

		public string TaskID { get; set; }

		/// <summary>
		/// The attribute keeps TaskType written by name even under ToPrettyJson, whose settings add
		/// no converters.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public AutomationTaskType TaskType { get; set; }

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		[DefaultValue(null)]
		public AlertDetailConfig AlertDetailConfig { get; set; }

		public string ToJson()
		{
			return JsonConvert.SerializeObject(this, GetJsonSerializerSettings());
		}

		public override string ToString()
		{
			return GetDescription();
		}

		/// <summary>
		/// Only Market reads a config, so a Market task needs MarketAlertConfig set before this is
		/// called. Chart, Account and General return fixed text from the helpers below, and any
		/// other value returns the enum name.
		/// </summary>
		public string GetDescription()
		{
			switch (TaskType)
			{
			case AutomationTaskType.Market:
				return MarketAlertConfig.Description;
			case AutomationTaskType.Chart:
				return GetChartAlertDescription();
			case AutomationTaskType.Account:
				return GetAccountAlertDescription();
			case AutomationTaskType.General:
				return GetGeneralAlertDescription();
			default:
				return TaskType.ToString();
			}
		}

		/// <summary>
		/// Each of these three helpers returns a constant string and reads no task state.
		/// </summary>
		private string GetChartAlertDescription()
		{
			return "Chart Alert Description Not Implemented";
		}

		private string GetAccountAlertDescription()
		{
			return "Account Alert Description Not Implemented";
		}

		private string GetGeneralAlertDescription()
		{
			return "General Alert Description Not Implemented";
		}
	}
}
