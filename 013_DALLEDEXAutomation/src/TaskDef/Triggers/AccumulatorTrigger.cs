/*
 * A trigger that relates an accumulating value to a target value. GetDescription looks up both
 * aliases through the caller's resolver. Only when both resolve does it describe them by their
 * input definitions; otherwise it uses each TriggerValue's alias.input text, as ToString does.
 * Both Value and TargetValue must be non-null.
 */
using System;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
	public class AccumulatorTrigger : ITriggerDef
	{
		public TriggerValue Value { get; set; }

		public TriggerValue TargetValue { get; set; }

		public string TriggerID { get; set; }

		public TriggerType TriggerType => TriggerType.Accumulator;

		public string GetDescription(Func<string, IInputDef> inputs)
		{
			IInputDef inputDef = inputs(Value.RefAlias);
			IInputDef inputDef2 = inputs(TargetValue.RefAlias);
			if (inputDef != null && inputDef2 != null)
			{
				return $"{inputDef} Accumulates To {inputDef2}";
			}
			return $"{Value} Accumulates To {TargetValue}";
		}

		public override string ToString()
		{
			return $"{Value} Accumulates To {TargetValue}";
		}
	}
}
