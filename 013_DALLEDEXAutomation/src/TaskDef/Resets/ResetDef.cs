/*
 * Pairs a trigger with value resets; ValueResets has no setter, starts empty and is filled in
 * place.
 */
using System.Collections.Generic;
using DALLEDEX.Automation.TaskDef.Triggers;

namespace DALLEDEX.Automation.TaskDef.Resets
{
	public class ResetDef
	{
		public List<ValueReset> ValueResets { get; } = new List<ValueReset>();

		public string ResetID { get; set; }

		public ITriggerDef Trigger { get; set; }
	}
}
