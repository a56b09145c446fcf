/*
 * Converts a market alert's price comparison into the trigger's comparison, matching each of the
 * seven values to the one with the same name.
 */
using DALLEDEX.Automation.TaskDef.Triggers;

namespace DALLEDEX.Automation.Alerts
{
	public static class ExtensionMethods
	{
		public static ComparisonTriggerDef.ValueCompare ToValueCompare(this MarketAlertConfig.PriceCompare comparison)
		{
			switch (comparison)
			{
				case MarketAlertConfig.PriceCompare.Hits:
					return ComparisonTriggerDef.ValueCompare.Hits;
				case MarketAlertConfig.PriceCompare.HitsFromBelow:
					return ComparisonTriggerDef.ValueCompare.HitsFromBelow;
				case MarketAlertConfig.PriceCompare.HitsFromAbove:
					return ComparisonTriggerDef.ValueCompare.HitsFromAbove;
				case MarketAlertConfig.PriceCompare.Crosses:
					return ComparisonTriggerDef.ValueCompare.Crosses;
				case MarketAlertConfig.PriceCompare.RisesAbove:
					return ComparisonTriggerDef.ValueCompare.RisesAbove;
				case MarketAlertConfig.PriceCompare.FallsBelow:
					return ComparisonTriggerDef.ValueCompare.FallsBelow;
				case MarketAlertConfig.PriceCompare.ChangesFrom:
					return ComparisonTriggerDef.ValueCompare.ChangesFrom;
				// A value outside the seven cases, such as an integer cast to the enum, is logged
				// as an error and falls back to Hits, so the caller always gets a usable
				// comparison.
				default:
					Tracing.ErrorTrace($"ExtensionMethods.ToValueCompare(), MarketAlertConfig.PriceCompare.{comparison} no conversion to ComparisonTriggerDef.ValueCompare. Using 'Hits'");
					return ComparisonTriggerDef.ValueCompare.Hits;
			}
		}
	}
}
