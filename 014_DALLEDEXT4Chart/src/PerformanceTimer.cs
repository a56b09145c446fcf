using System;
using System.Runtime.InteropServices;

namespace DALLEDEX.T4Chart
{
	/// <summary>
	/// Simple class to utilize the Windows Performance Timer API that can allot timing sub
	/// microsecond resolution. Be aware that the frequency despite displaying a
	/// nano-second frequency use the most fine grained scale available - microseconds. 
	/// </summary>
    class PerformanceTimer
    {
        // The counter is read through Stopwatch, which is QueryPerformanceCounter on Windows and
        // the system's monotonic clock elsewhere (kernel32 is not there under Mono).
        private static int QueryPerformanceFrequency(out long frequency) { frequency = System.Diagnostics.Stopwatch.Frequency; return 1; }
        private static int QueryPerformanceCounter(out long tick) { tick = System.Diagnostics.Stopwatch.GetTimestamp(); return 1; }

        /// <summary>
        /// _stop and _start stay zero until Stop and Start are called, so reading an elapsed value
        /// before either call yields the one-tick floor rather than an error.
        /// </summary>
        long _start, _stop, _frequency;

		/// <summary>
		/// Constructor, figures out timer information (the OS maximum precision)
		/// </summary>
		public PerformanceTimer()
		{
			// A zero frequency means no high-resolution counter, and every elapsed value divides
			// by it, so construction must fail here rather than later.
			QueryPerformanceFrequency(out _frequency);
			if(_frequency == 0)
				throw( new InvalidOperationException("Computer does not support high resolution timing.") );
		}

		/// <summary>
		/// Constructor, figures out timer information and starts
		/// the timer if desired by the user
		/// </summary>
		/// <param name="pbAutoStart">Start timer?</param>
		/// <see cref="PerformanceTimer()"/>
		public PerformanceTimer( bool pbAutoStart )
		{
			QueryPerformanceFrequency(out _frequency);
			if(_frequency == 0)
				throw( new InvalidOperationException("Computer does not support high resolution timing.") );
			// The counter is sampled only after the frequency check, so an auto-started timer
			// never runs on unsupported hardware.
			if ( pbAutoStart )
				Start();
		}

		/// <summary>
		/// Returns the number of performance counter ticks between start and stop, at least 1.
		/// </summary>
		public long ElapsedTicks { get { return Math.Max(_stop - _start, 1); } }

		/// <summary>
		/// Returns the time elapsed in decimal on the scale of microseconds.
		/// <para>Sample usage</para>
		/// <code>
		/// PerformanceTimer pt = new PerformanceTimer();
		/// pt.Start();
		/// DoSometing();
		/// pt.Stop();
		/// Console.WriteLine("Time to execute: "+pt.ElapsedMicroseconds+" microseconds.");
		/// </code>
		/// <para>Will output a result like: Time to execute 2.56 microseconds.</para>
		/// </summary>
		public decimal ElapsedMicroseconds { get { return ElapsedSeconds*1000*1000; } }

		/// <summary>
		/// Returns the time elapsed in decimal on the scale of milliseconds.
		/// See ElapsedMicroseconds for example.
		/// </summary>
		public decimal ElapsedMilliseconds { get { return ElapsedSeconds*1000; } }

		/// <summary>
		/// Returns the time elapsed in seconds.
		/// See ElapsedMicroseconds for example.
		/// </summary>
		public decimal ElapsedSeconds { get { return (decimal)ElapsedTicks/(decimal)_frequency; } }

		/// <summary>
		/// Converts the elapsed seconds to TimeSpan's 100 ns units.
		/// </summary>
		public TimeSpan ElapsedTimeSpan { get { return new TimeSpan((long)(ElapsedSeconds * TimeSpan.TicksPerSecond)); } }

        public long TicksPerSecond { get { return _frequency; } }
        public void Start()
		{
            QueryPerformanceCounter(out _start);
		}
        /// <summary>
        /// Each Stop method samples the counter and then converts, so calling one again without
        /// Start measures from the same start point.
        /// </summary>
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
        public static long CurrentTimeTicks()
		{
			long l;
            QueryPerformanceCounter(out l);
			return l;
		}
        /// <summary>
        /// This queries the OS on every read, unlike TicksPerSecond, which returns the value
        /// captured at construction.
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
