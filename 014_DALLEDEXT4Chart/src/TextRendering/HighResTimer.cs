using System;
using System.Runtime.InteropServices;

namespace DALLEDEX.T4Chart.TextRendering
{
	/// <summary>
	/// Wraps the Windows QueryPerformanceCounter; all elapsed values come from counter ticks
	/// divided by the counter frequency read once at construction.
	/// </summary>
	internal class HighResTimer
	{
		private long _start;
		private long _stop;
		private long _frequency;
		// The counter is read through Stopwatch, which is QueryPerformanceCounter on Windows and
		// the system's monotonic clock elsewhere (kernel32 is not there under Mono).
		private static int QueryPerformanceFrequency(out long frequency) { frequency = System.Diagnostics.Stopwatch.Frequency; return 1; }
		private static int QueryPerformanceCounter(out long tick) { tick = System.Diagnostics.Stopwatch.GetTimestamp(); return 1; }

		public HighResTimer()
		{
			QueryPerformanceFrequency(out _frequency);
			// A zero frequency would make every elapsed value divide by zero, so construction
			// fails instead.
			if (_frequency == 0) throw new InvalidOperationException("Computer does not support high resolution timing.");
		}
		public HighResTimer(bool pbAutoStart)
		{
			QueryPerformanceFrequency(out _frequency);
			if (_frequency == 0) throw new InvalidOperationException("Computer does not support high resolution timing.");
			if (pbAutoStart)
			{
				Start();
			}
		}
		public long ElapsedTicks
		{
			// Clamped to at least 1 tick, so an unset or reversed interval never reports zero or
			// negative time.
			get { return Math.Max(_stop - _start,1); }
		}
		public decimal ElapsedMicroseconds
		{
			get { return ElapsedSeconds * 1000 * 1000; }
		}
		public decimal ElapsedMilliseconds
		{
			get { return ElapsedSeconds * 1000; }
		}
		public decimal ElapsedSeconds
		{
			// Decimal division keeps fractional seconds; with a 10,000,000 Hz counter, 2,500 ticks
			// give 0.00025 seconds.
			get { return (decimal)ElapsedTicks / _frequency; }
		}
		public TimeSpan ElapsedTimeSpan
		{
			// Converts seconds to TimeSpan's 100 ns units; the cast truncates any fraction of a
			// TimeSpan tick.
			get { return new TimeSpan((long)(ElapsedSeconds * TimeSpan.TicksPerSecond)); }
		}

		/// <summary>
		/// Number of time units per second.
		/// </summary>
		public long TicksPerSecond
		{
			get { return _frequency; }
		}
		/// <summary>
		/// Calling Start again restarts the interval; the stop value is kept until the next Stop
		/// call.
		/// </summary>
		public void Start()
		{
			QueryPerformanceCounter(out _start);
		}
		public decimal StopSeconds()
		{
			QueryPerformanceCounter(out _stop);
			return ElapsedSeconds;
		}
		public decimal StopMilliseconds()
		{
			QueryPerformanceCounter(out _stop);
			return ElapsedMilliseconds;
		}
		public long StopTicks()
		{
			QueryPerformanceCounter(out _stop);
			return ElapsedTicks;
		}
		/// <summary>
		/// Return the current time value in ticks.
		/// </summary>
		public static long CurrentTimeTicks()
		{
			long l;
			QueryPerformanceCounter(out l);
			return l;
		}

		/// <summary>
		///   Number of ticks per second of the QPC timer
		/// </summary>
		public static long TimerFrequecy
		{
			get
			{
				long l;
				QueryPerformanceFrequency(out l);
				return l;
			}
		}
	}
}
