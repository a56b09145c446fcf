/*
 * A market input whose ID joins exchange, contract and market IDs with "::" inside "market[...]",
 * and ToString returns that ID. Validate checks each of the three IDs on its own, so three empty
 * IDs give three separate errors.
 */
namespace DALLEDEX.Automation.TaskDef.Inputs
{
	public class MarketInputDef : IInputDef
	{
		/// <summary>
		/// E.g. "X", "C", "M" with Delayed set gives "market[X::C::M'Delayed]"; a null ID adds
		/// nothing to the string.
		/// </summary>
		public string InputID => "market[" + ExchangeID + "::" + ContractID + "::" + MarketID + (Delayed ? "'Delayed" : "") + "]";

		public InputType InputType => InputType.Market;

		public string Alias { get; set; }

		public string ExchangeID { get; set; }

		public string ContractID { get; set; }

		public string MarketID { get; set; }

		public bool Delayed { get; set; }

		public override string ToString()
		{
			return InputID;
		}

		public void Validate(System.Action<string> reportError)
		{
			if (string.IsNullOrEmpty(ExchangeID))
			{
				reportError("ExchangeID is empty.");
			}
			if (string.IsNullOrEmpty(ContractID))
			{
				reportError("ContractID is empty.");
			}
			if (string.IsNullOrEmpty(MarketID))
			{
				reportError("MarketID is empty.");
			}
		}
	}
}
