namespace DALLEDEX.Automation.TaskDef
{
	/// <summary>
	/// The kind of an automation task; written by name in the task JSON (AutomationTaskDef.TaskType).
	/// Alert is what the front-end submits for its alerts; MarketWatch marks a market alert in 012.
	/// </summary>
	public enum AutomationTaskType
	{
		Market,

		Chart,

		Account,

		General,

		Alert,

		MarketWatch
	}

	/// <summary>
	/// The state of a task as the server reports it (MsgAutomationUpdate.State). A task just submitted
	/// (state not set) is Running; Active is a triggered alert, flashing until dismissed.
	/// </summary>
	public enum AutomationTaskState
	{
		Running,

		Active,

		Paused,

		Finished
	}
}
