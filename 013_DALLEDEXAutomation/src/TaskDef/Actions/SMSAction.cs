/*
 * Settings for an action whose type is always SMSAlert: country code, phone number and message
 * text, each stored as a string.
 */
namespace DALLEDEX.Automation.TaskDef.Actions
{
	public class SMSAction : IAction
	{
		public string ActionID { get; set; }

		public ActionType ActionType => ActionType.SMSAlert;

		public string CountryCode { get; set; }

		public string PhoneNumnber { get; set; }

		public string Message { get; set; }
	}
}
