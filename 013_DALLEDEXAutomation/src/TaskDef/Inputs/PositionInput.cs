/*
 * A position input keyed by account and market, e.g. AccountID "A1" and MarketID "M1" give
 * "position[A1::M1]". Validate reports each empty ID as its own error.
 */
namespace DALLEDEX.Automation.TaskDef.Inputs
{
	public class PositionInput : IInputDef
	{
		public string InputID => "position[" + AccountID + "::" + MarketID + "]";

		public InputType InputType => InputType.Position;

		public string Alias { get; set; }

		public string AccountID { get; set; }

		public string MarketID { get; set; }

		public void Validate(System.Action<string> reportError)
		{
			if (string.IsNullOrEmpty(AccountID))
			{
				reportError("AccountID is empty.");
			}
			if (string.IsNullOrEmpty(MarketID))
			{
				reportError("MarketID is empty.");
			}
		}
	}
}
