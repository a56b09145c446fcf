using System;

namespace DALLEDEX.Automation.TaskDef.Actions
{
	/// <summary>
	/// Interface for an action.
	/// </summary>
	public interface IAction
	{
		string ActionID { get; }

		/// <summary>
		/// Type of action.
		/// </summary>
		ActionType ActionType { get; }
	}
}
