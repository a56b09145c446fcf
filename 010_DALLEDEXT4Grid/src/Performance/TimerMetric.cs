using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.Performance
{
	/// <summary>
	/// Keeps the last avgcount durations in a ring buffer and reports their mean in milliseconds.
	/// </summary>
	public class TimerMetric : Metric
	{
		public TimerMetric(string compid, string category, string countername, int ord, int avgcount)
			: base(compid, category, countername, ord)
		{
			// avgcount must be at least one; with zero, Stop divides by zero in the modulo.
			mTimes = new long[avgcount];
		}
		
		// start calculating a new timing sequence
		public void Start()
		{
			mStartTime = PerformanceTimer.CurrentTimeTicks();
		}

		// stop calculating a timing sequence, and save it.
		public void Stop()
		{
			long timetaken = PerformanceTimer.CurrentTimeTicks() - mStartTime;
			mTimes[mCurrIdx] = timetaken;

			// Wraps the write index so the oldest sample is overwritten, e.g. with 4 slots the
			// fifth Stop writes slot 0.
			mCurrIdx = (mCurrIdx + 1) % mTimes.Length;
			mCount++;
			OnMetricUpdated();
		}

		// return average of all saved timin sequences in milliseconds.
		public double Value
		{
			get
			{
				double result = 0;
				if (mCount > 0)
				{
					// Before the buffer fills only the first mCount slots hold samples; after that
					// all slots are averaged.
					int count = mCount > mTimes.Length ? mTimes.Length : mCount;
					double total = 0;
					for (int i = 0; i < count; i++)
					{
						total += mTimes[i];
					}

					// Ticks become milliseconds by dividing by the timer frequency: 50,000 ticks
					// at 10,000,000 per second is 5 ms.
					result = (double)(total / (double)count / (double)PerformanceTimer.TimerFrequecy) * 1000.0;
				}
				return result;
			}
		}

		// resets all saved metric data.
		public void Reset()
		{
			// Old samples stay in the array but are ignored, since Value only reads the first
			// mCount slots.
			mCurrIdx = 0;
			mCount = 0;
		}

		protected override string FormattedValue
		{
			get
			{
				double dval = Value;
				// N0 rounds to whole milliseconds, so averages below 0.5 ms show as 0 ms.
				return string.Format("{0:N0} ms", dval);
			}

		}

		private long[] mTimes;
		private volatile int mCurrIdx;
		private volatile int mCount;
		private long mStartTime;
	}
}
