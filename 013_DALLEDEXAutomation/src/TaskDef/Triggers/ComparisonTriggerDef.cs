/*
 * A trigger that compares two TriggerValues by one of seven ValueCompare modes, with Hits as the
 * default. GetDescription resolves both aliases through the caller's lookup. When both resolve, it
 * builds the text from each value's own GetDescription, which shows a UserValueInput as its plain
 * number. When either lookup fails, or for ChangesFrom, which has no case in the switch, it
 * returns ValueA's alias.input, the enum name and ValueB's text.
 */
using System;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
	public class ComparisonTriggerDef : ITriggerDef
	{
		public enum ValueCompare
		{
			Hits,
			HitsFromBelow,
			HitsFromAbove,
			Crosses,
			RisesAbove,
			FallsBelow,
			ChangesFrom
		}

		public ValueCompare Comparison { get; set; } = ValueCompare.Hits;

		public TriggerValue ValueA { get; set; }

		public TriggerValue ValueB { get; set; }

		public string TriggerID { get; set; }

		public TriggerType TriggerType => TriggerType.Comparison;

		/// <summary>
		/// E.g. ValueA "m"/"Last" resolving to a market input and ValueB resolving to a
		/// UserValueInput of 100, with RisesAbove, gives "m.Last Rises Above 100".
		/// </summary>
		public string GetDescription(Func<string, IInputDef> inputs)
		{
			IInputDef inputDef = inputs(ValueA.RefAlias);
			IInputDef inputDef2 = inputs(ValueB.RefAlias);
			if (inputDef != null && inputDef2 != null)
			{
				switch (Comparison)
				{
				case ValueCompare.Hits:
					return ValueA.GetDescription(inputDef) + " Hits " + ValueB.GetDescription(inputDef2);
				case ValueCompare.HitsFromBelow:
					return ValueA.GetDescription(inputDef) + " Hits " + ValueB.GetDescription(inputDef2) + " From Below";
				case ValueCompare.HitsFromAbove:
					return ValueA.GetDescription(inputDef) + " Hits " + ValueB.GetDescription(inputDef2) + " From Above";
				case ValueCompare.Crosses:
					return ValueA.GetDescription(inputDef) + " Crosses " + ValueB.GetDescription(inputDef2);
				case ValueCompare.RisesAbove:
					return ValueA.GetDescription(inputDef) + " Rises Above " + ValueB.GetDescription(inputDef2);
				case ValueCompare.FallsBelow:
					return ValueA.GetDescription(inputDef) + " Falls Below " + ValueB.GetDescription(inputDef2);
				}
			}
			return $"{ValueA.RefAlias}.{ValueA.InputValue} {Comparison} {ValueB}";
		}

		public override string ToString()
		{
			return $"{ValueA} {Comparison} {ValueB}";
		}
	}
}
