/*
 * Settings for an action whose type is always EmailAlert: a destination email address and message
 * text.
 */
namespace DALLEDEX.Automation.TaskDef.Actions
{
	public class EmailAction : IAction
	{
		public enum SendType
		{
			SMS,
			Email
		}

		public string ActionID { get; set; }

		public ActionType ActionType => ActionType.EmailAlert;

		public string EmailAddress { get; set; }

		public string Message { get; set; }
	}
}
