namespace DALLEDEX.Automation.TaskDef.Inputs
{
	/// <summary>
	/// Type of input.
	/// </summary>
	public enum InputType
	{
		/// <summary>
		/// No explicit values, so member order sets the underlying numbers 0 to 5.
		/// </summary>
		Market,

		DynamicMarket,

		Chart,

		Account,

		Position,

		UserValue
	}
}
