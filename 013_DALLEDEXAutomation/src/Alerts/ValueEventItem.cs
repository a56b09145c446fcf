using Newtonsoft.Json;

namespace DALLEDEX.Automation.Alerts
{
	public class ValueEventItem
    {
		/// <summary>
		/// Has no initializer, so it is null, and ChartAlertConfig.Event starts as null.
		/// </summary>
		public static ValueEventItem Empty;
    }
}
