/*
 * An account input whose ID wraps the account, e.g. AccountID "A1" gives "account[A1]". Validate
 * reports one error when AccountID is null or empty.
 */
namespace DALLEDEX.Automation.TaskDef.Inputs
{
	public class AccountInput : IInputDef
	{
		public string InputID => "account[" + AccountID + "]";

		public InputType InputType => InputType.Account;

		public string Alias { get; set; }

		public string AccountID { get; set; }

		public void Validate(System.Action<string> reportError)
		{
			if (string.IsNullOrEmpty(AccountID))
			{
				reportError("AccountID is empty.");
			}
		}
	}
}
