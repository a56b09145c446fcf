/*
 * Writes a task as indented JSON with default settings. Unlike ToJson it keeps null members, and
 * only enums marked with a converter attribute, such as TaskType, are written as names.
 */
using Newtonsoft.Json;

namespace DALLEDEX.Automation.TaskDef
{
	public static class AutomationTaskDefinitionExtensions
	{
		public static string ToPrettyJson(this AutomationTaskDef def)
		{
			JsonSerializerSettings jsonSerializerSettings = new JsonSerializerSettings();
			jsonSerializerSettings.Formatting = Formatting.Indented;
			return JsonConvert.SerializeObject(def, jsonSerializerSettings);
		}
	}
}
