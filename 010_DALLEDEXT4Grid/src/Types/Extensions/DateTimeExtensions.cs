/*
 * Returns midnight of the Sunday that starts the date's week.
 */
using System;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class DateTimeExtensions
	{
		public static DateTime StartOfWeek(this DateTime date)
		{
			// DayOfWeek counts from Sunday as 0, so a Wednesday (3) steps back 3 days.
			return date.Date.AddDays(-1 * (int)date.DayOfWeek);
		}
	}
}
