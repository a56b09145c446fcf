namespace DALLEDEX.T4Spreader.Defintion {
	/// <summary>
	/// Ties a leg definition to its position in the spread and a price implied for that leg.
	/// </summary>
	public class SpreadDefinitionOperation {
		public int LegIndex { get; set; }
		public double ImpliedPrice { get; set; }
		public SpreadLegDefinition SpreadLegDefinition { get; set; }

		//
		// Constructors
		//

		// Initializes the class with the leg definition only
		public SpreadDefinitionOperation(SpreadLegDefinition poSpreadLegDefinition) {
			this.SpreadLegDefinition = poSpreadLegDefinition;
			// Defaults to the first leg and an implied price of zero.
			this.LegIndex = 0;
			this.ImpliedPrice = 0.0;
		}

		// Initializes the class with a leg index
		public SpreadDefinitionOperation(SpreadLegDefinition poSpreadLegDefinition, int piLegIndex) {
			this.SpreadLegDefinition = poSpreadLegDefinition;
			this.LegIndex = piLegIndex;
			// No implied price given, so it stays at zero.
			this.ImpliedPrice = 0.0;
		}

		// Initializes the class with a leg index and the implied price
		public SpreadDefinitionOperation(SpreadLegDefinition poSpreadLegDefinition, int piLegIndex,
			double pdblImpliedPrice) {
			this.SpreadLegDefinition = poSpreadLegDefinition;
			this.LegIndex = piLegIndex;
			this.ImpliedPrice = pdblImpliedPrice;
		}
	}
}
