/*
 * Pairs a trigger value with a decimal increment.
 */
using DALLEDEX.Automation.TaskDef.Triggers;

namespace DALLEDEX.Automation.TaskDef.Resets
{
	public class ValueReset
	{
		public TriggerValue Value { get; set; }

		public decimal Increment { get; set; }
	}
}
