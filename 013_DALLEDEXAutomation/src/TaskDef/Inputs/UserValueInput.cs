/*
 * A fixed user value whose ID appends "p" when IsMarketPrice is set, e.g. 10.5 gives
 * "uservalue:[10.5p]", with the decimal formatted in the current culture. Validate reports
 * nothing.
 */
namespace DALLEDEX.Automation.TaskDef.Inputs
{
	public class UserValueInput : IInputDef
	{
		public string InputID => $"uservalue:[{Value}{((!IsMarketPrice) ? "" : "p")}]";

		public InputType InputType => InputType.UserValue;

		public string Alias { get; set; }

		public decimal Value { get; set; }

		public bool IsMarketPrice { get; set; }

		public void Validate(System.Action<string> reportError)
		{
		}
	}
}
