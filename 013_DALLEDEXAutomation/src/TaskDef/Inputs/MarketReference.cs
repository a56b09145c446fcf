/*
 * Holds a reference alias and an inline market definition. Each is left out of the JSON when null
 * and stays null when absent from it.
 */
using Newtonsoft.Json;

namespace DALLEDEX.Automation.TaskDef.Inputs
{
	public class MarketReference
	{
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		public string RefAlias { get; set; }

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		public MarketInputDef Market { get; set; }
	}
}
