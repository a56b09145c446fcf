using System.Threading.Tasks;

namespace DALLEDEX.Automation.TaskDef
{
	/// <summary>
	/// Task definition elemnt category categories.
	/// </summary>
	public enum ValidationCategory
	{
		/// <summary>
		/// An element of inputs.
		/// </summary>
		Inputs,

		/// <summary>
		/// An element of run conditions.
		/// </summary>
		RunConditions,

		/// <summary>
		/// An element of triggers.
		/// </summary>
		Trgigers,

		/// <summary>
		/// An element of actions.
		/// </summary>
		Actions,

		/// <summary>
		/// An element of reset conditions.
		/// </summary>
		Reset,

		/// <summary>
		/// An element of other.
		/// </summary>
		Other,
	}
}
