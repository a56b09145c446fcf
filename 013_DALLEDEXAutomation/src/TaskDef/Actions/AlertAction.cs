/*
 * Settings for an action whose type is always Sound: message text, a window-flash flag, an audio
 * file and a nullable loop flag.
 */
namespace DALLEDEX.Automation.TaskDef.Actions
{
	public class AlertAction : IAction
	{
		public string ActionID { get; set; }

		public ActionType ActionType => ActionType.Sound;

		public string Message { get; set; }

		public bool FlashWindow { get; set; }

		public string AudioFile { get; set; }

		public bool? Loop { get; set; }
	}
}
