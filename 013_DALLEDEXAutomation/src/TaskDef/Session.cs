/*
 * A start and an end time of day, each kept as an hour byte and a minute byte.
 */
namespace DALLEDEX.Automation.TaskDef
{
	public class Session
	{
		public class SessionTime
		{
			public byte Hour { get; set; }

			public byte Minute { get; set; }
		}

		public SessionTime StartTime { get; set; }

		public SessionTime EndTime { get; set; }
	}
}
