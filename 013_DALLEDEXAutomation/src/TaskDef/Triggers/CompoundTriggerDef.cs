/*
 * Groups child triggers under a CompoundMethod; Triggers has no setter, starts empty and is filled
 * in place. GetDescription and ToString both return one fixed string and ignore the children and
 * the resolver.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
	public class CompoundTriggerDef : ITriggerDef
	{
		public List<ITriggerDef> Triggers { get; } = new List<ITriggerDef>();

		public CompoundMethod Compounding { get; set; }

		public string TriggerID { get; set; }

		public TriggerType TriggerType => TriggerType.Compound;

		public string GetDescription(Func<string, IInputDef> inputs)
		{
			return ToString();
		}

		public override string ToString()
		{
			return "Compound Trigger (description not yet implemented)";
		}
	}
}
