/*
 * A trigger on one value changing. GetDescription names the resolved input when the alias resolves
 * and otherwise uses the alias.input text. ToString needs no resolver and gives the shorter "...
 * Changes" form.
 */
using System;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
	public class ChangeTriggerDef : ITriggerDef
	{
		public TriggerValue Value { get; set; }

		public string TriggerID { get; set; }

		public TriggerType TriggerType => TriggerType.Change;

		public string GetDescription(Func<string, IInputDef> inputs)
		{
			IInputDef inputDef = inputs(Value.RefAlias);
			if (inputDef != null)
			{
				return $"{inputDef} Changes Value";
			}
			return $"{Value} Changes Value";
		}

		public override string ToString()
		{
			return $"{Value} Changes";
		}
	}
}
