/*
 * Refers to an input by alias plus the value read from it, printed as "alias.value".
 * GetDescription shows a UserValueInput as its number, and shows any other input, or null, as that
 * alias.value text.
 */
using Newtonsoft.Json;
using DALLEDEX.Automation.TaskDef.Inputs;

namespace DALLEDEX.Automation.TaskDef.Triggers
{
	public class TriggerValue
	{
		public string RefAlias { get; set; }

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
		public string InputValue { get; set; }

		public override string ToString()
		{
			return RefAlias + "." + InputValue;
		}

		public string GetDescription(IInputDef input)
		{
			if (input != null)
			{
				if (input is UserValueInput userValueInput)
				{
					return $"{userValueInput.Value}";
				}
				return RefAlias + "." + InputValue;
			}
			return ToString();
		}
	}
}
