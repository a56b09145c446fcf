/*
 * The kinds of alert action. Each Description attribute holds the text shown for that choice.
 */
using System.ComponentModel;

namespace DALLEDEX.Automation.TaskDef.Actions
{
	/// <summary>
	/// Type of action.
	/// </summary>
	public enum ActionType
	{
		[Description("Email")]
		EmailAlert,

		[Description("Text Message")]
		SMSAlert,

		[Description("Sound")]
		Sound,
	}
}
