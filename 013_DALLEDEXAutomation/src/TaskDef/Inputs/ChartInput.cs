/*
 * Describes a chart input: chart type, bar size as an interval kind plus a period, a session
 * filter, extra string settings and a MarketReference naming the source market. InputID is the
 * same constant string for every instance, and Validate reports nothing.
 */
using System.Collections.Generic;
using DALLEDEX.T4Chart;

namespace DALLEDEX.Automation.TaskDef.Inputs
{
	public class ChartInput : IInputDef
	{
		public class BarInterval
		{
			public ChartInterval Interval { get; set; }

			public int Period { get; set; }
		}

		public class SessionFilter
		{
			public SessionFilter Session { get; set; }

			public bool AlignToSession { get; set; }
		}

		public string InputID => "TODO";

		public InputType InputType => InputType.Chart;

		public string Alias { get; set; }

		public ChartType ChartType { get; set; }

		public BarInterval BarSize { get; set; }

		public SessionFilter Session { get; set; }

		/// <summary>
		/// Unlike AutomationTaskDef.ExConfig this has a setter and no initializer, so it is null
		/// unless assigned or present in the JSON.
		/// </summary>
		public Dictionary<string, string> ExConfig { get; set; }

		public MarketReference Market { get; set; }

		public void Validate(System.Action<string> reportError)
		{
		}
	}
}
