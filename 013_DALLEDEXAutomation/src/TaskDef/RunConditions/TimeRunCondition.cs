/*
 * A run condition holding session time ranges in a list with no setter that starts empty.
 * Description stays null, and Validate reports nothing.
 */
using System.Collections.Generic;
using DALLEDEX.T4Chart;

namespace DALLEDEX.Automation.TaskDef.RunConditions
{
	public class TimeRunCondition : IRunCondition
	{
		public RunConditionType RunConditionType => RunConditionType.Time;

		public List<SessionTimeRange> RunTimes { get; } = new List<SessionTimeRange>();

		public string Description { get; }

		public void Validate(System.Action<string> reportError)
		{
		}
	}
}
