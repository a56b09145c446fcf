/*
 * An immutable validation message tagged with a category and an index. The two-argument
 * constructor sets Index to -1 when no index is given.
 */
namespace DALLEDEX.Automation.TaskDef
{
	public class ValidationError
	{
		public ValidationCategory Category { get; }

		public int Index { get; }

		public string ErrorMessage { get; }

		public ValidationError(ValidationCategory category, string errorMessage)
			: this(category, -1, errorMessage)
		{
		}

		public ValidationError(ValidationCategory category, int index, string errorMessage)
		{
			Category = category;
			Index = index;
			ErrorMessage = errorMessage;
		}
	}
}
