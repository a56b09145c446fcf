using System;

namespace DALLEDEX.Automation.TaskDef.Inputs
{
	/// <summary>
	/// Interface for an input definition.
	/// </summary>
	public interface IInputDef
	{
		string InputID { get; }

		/// <summary>
		/// Type of input
		/// </summary>
		InputType InputType { get; }

		/// <summary>
		/// Alias name for referencing the market.
		/// </summary>
		string Alias { get; set; }

		/// <summary>
		/// Validate the inpput and report an error if not valid.
		/// </summary>
		/// <param name="reportError">Action to call to report an error.</param>
		void Validate(Action<string> reportError);
	}
}
