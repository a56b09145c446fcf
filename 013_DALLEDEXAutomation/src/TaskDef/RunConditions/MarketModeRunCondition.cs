/*
 * A run condition listing market modes. RunModes starts as an empty list. Description has no
 * setter and no initializer, so it stays null, and Validate reports nothing.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace DALLEDEX.Automation.TaskDef.RunConditions
{
	public class MarketModeRunCondition : IRunCondition
	{
		public RunConditionType RunConditionType => RunConditionType.MarketMode;

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		public List<MarketMode> RunModes { get; set; } = new List<MarketMode>();

		public string Description { get; }

		public void Validate(System.Action<string> reportError)
		{
		}
	}
}
