using System;
using System.Runtime.InteropServices;

namespace DALLEDEX.T4Grid.TextRendering
{
	internal class HighResTimer
	{
		[DllImport("kernel32.dll")]
		private static extern int QueryPerformanceFrequency(out long frequency);

		[DllImport("kernel32.dll")]
		private static extern int QueryPerformanceCounter(out long tick);

		private long mStart;
		private long mStop;
		private long mFrequency;

		public HighResTimer()
		{
			QueryPerformanceFrequency(out mFrequency);
			// A frequency of zero means the performance counter is unavailable, so the timer
			// cannot be used.
			if(mFrequency == 0)
				throw new InvalidOperationException("Computer does not support high resolution timing.");
		}

		public HighResTimer(bool autoStart)
		{
			QueryPerformanceFrequency(out mFrequency);
			if(mFrequency == 0)
				throw new InvalidOperationException("Computer does not support high resolution timing.");

			if(autoStart)
				Start();
		}

		/// <summary>
		/// Returns the total number of ticks elapsed.
		/// </summary>
		public long ElapsedTicks => Math.Max(mStop - mStart, 1L);

		/// <summary>
		/// Returns the total number of microseconds elapsed.
		/// </summary>
		public decimal ElapsedMicroseconds => ElapsedSeconds * 1000m * 1000m;

		/// <summary>
		/// Returns the total number of milliseconds elapsed.
		/// </summary>
		public decimal ElapsedMilliseconds => ElapsedSeconds * 1000m;

		/// <summary>
		/// Returns the total number of seconds elapsed.
		/// </summary>
		public decimal ElapsedSeconds => ElapsedTicks / (decimal)mFrequency;

		/// <summary>
		/// Returns a <see cref="TimeSpan"/> structure for the total time elapsed.
		/// </summary>
		public TimeSpan ElapsedTimeSpan => new TimeSpan((long)(ElapsedSeconds * TimeSpan.TicksPerSecond));

		/// <summary>
		/// Returns the number of ticks per second.
		/// </summary>
		public long TicksPerSecond => mFrequency;

		/// <summary>
		/// Starts the timer.
		/// </summary>
		public void Start()
		{
			QueryPerformanceCounter(out mStart);
		}

		/// <summary>
		/// Stops the timer, and returns the elapsed time in seconds.
		/// </summary>
		public decimal StopSeconds()
		{
			QueryPerformanceCounter(out mStop);
			return ElapsedSeconds;
		}

		/// <summary>
		/// Stops the timer, and returns the elapsed time in milliseconds.
		/// </summary>
		public decimal StopMilliseconds()
		{
			QueryPerformanceCounter(out mStop);
			return ElapsedMilliseconds;
		}

		/// <summary>
		/// Stops the timer, and returns the number of ticks elapsed.
		/// </summary>
		public long StopTicks()
		{
			QueryPerformanceCounter(out mStop);
			return ElapsedTicks;
		}

		/// <summary>
		/// Gets the current time in ticks.
		/// </summary>
		/// <returns></returns>
		public static long CurrentTimeTicks()
		{
			QueryPerformanceCounter(out var ret);
			return ret;
		}

		/// <summary>
		/// Returns the number of performance counter ticks per second.
		/// </summary>
		public static long TimerFrequecy
		{
			get
			{
				// This queries the counter frequency again on every access, independent of any
				// instance.
				QueryPerformanceFrequency(out var ret);
				return ret;
			}
		}

	}
}
