/*
 * A trigger given as an expression string. GetDescription ignores the resolver and returns the
 * expression, or an empty string when it is null.
 */
using System;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
	public class ExpressionTriggerDef : ITriggerDef
	{
		public string Expression { get; set; }

		public string TriggerID { get; set; }

		public TriggerType TriggerType => TriggerType.Expression;

		public string GetDescription(Func<string, IInputDef> inputs)
		{
			return ToString();
		}

		public override string ToString()
		{
			return Expression ?? "";
		}
	}
}
