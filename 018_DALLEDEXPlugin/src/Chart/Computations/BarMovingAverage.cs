/*
 * Computes a moving average of bar prices, plus a sample standard deviation of the last Periods
 * prices around that average, and publishes both as MAValue points in a DataSeries. The
 * constructor fixes the averaging method, the bar price to use and the window length. Compute
 * dispatches on the method to one of nine ComputeXXX routines. Each routine walks the bar series
 * from a start index and appends at most one point per bar once enough bars are available.
 * ReCompute clears the output and starts from bar 0, while Update resumes from the last stored
 * point, whose DataIndex and Accum carry the running state the recursive methods need. The
 * adaptive method reads two extra periods that SetExConfig must supply first, and the HMA method
 * keeps two helper instances in mState between calls.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.Plugin.Chart.DataProvider;

namespace DALLEDEX.Plugin.Chart.Computations
{
	public class BarMovingAverage : IDataProvider
	{
		/// <summary>
		/// Shared by every instance: the MA definition with an AVG field for the averaged value and
		/// a STDDEV field, both read from MAValue.
		/// </summary>
		public static readonly DataDefinition DataDef;

		private readonly MovingAverageType mMAType;
		private readonly AvgPriceType PriceType;
		/// <summary>
		/// Window length, at least 1 as the constructor enforces; every method uses it both for the
		/// average and for the standard deviation window.
		/// </summary>
		private readonly int Periods;

		/// <summary>
		/// Null until ComputeHMA first runs; it then holds a two-element BarMovingAverage array of
		/// LWMA helpers, over Periods and half of Periods bars, which later HMA updates reuse.
		/// </summary>
		private object mState;

		static BarMovingAverage()
		{
			DataDef = new DataDefinition("MA", typeof(MAValue));
			DataDef.AddDataField(new DataField<MAValue, Double>("AVG", v => v.Avg, true, "", true, true));
			DataDef.AddDataField(new DataField<MAValue, Double>("STDDEV", v => v.StdDev, false, "{0:N2}", false, true));
		}

		/// <summary>
		/// The computation DataDefinition.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// The computed indicator values as a IDataSource.
		/// </summary>
		///-------------------------------------------------------------------------------------------------

		public IDataSource Data
		{
			get { return mData; }
		}
		/// <summary>
		/// Output series; points are appended in bar order between BeginUpdate and EndUpdate, and
		/// it is cleared only by ReCompute and Reset.
		/// </summary>
		private readonly DataSeries mData = new DataSeries();

		/// <summary>
		/// Extra named settings; only ComputeAMA reads it, and it expects Int32 values under
		/// FastSCPeriods and SlowSCPeriods. Entries persist across computations.
		/// </summary>
		private Dictionary<string, object> mExConfig = new Dictionary<string, object>();

		public BarMovingAverage(MovingAverageType maType, AvgPriceType priceType, Int32 periods)
		{
			// Reject windows below 1, since every method divides by Periods or uses Periods - 1 as
			// the first output index.
			if (periods < 1)
			{
				throw new ArgumentException(String.Format("Moving average computation minimum periods value is 1. {0} passed as parameter.", periods), "periods");
			}

			mMAType = maType;
			PriceType = priceType;
			Periods = periods;
		}

		/// <summary>
		/// Adds or overwrites a setting; it affects the output only after a later ReCompute or
		/// Update.
		/// </summary>
		public void SetExConfig(String key, Object value)
		{
			mExConfig[key] = value;
		}

		/// <summary>
		/// Full rebuild: clearing first makes Compute start from bar 0 with zero accumulators.
		/// </summary>
		public void ReCompute(IBarDataSeries series)
		{
			mData.Clear();

			this.Compute(series, null);
		}

		/// <summary>
		/// startPt is not read; when the output already has points, computation resumes from the
		/// last stored MAValue rather than from a time.
		/// </summary>
		public void Update(IBarDataSeries series, DateTime startPt)
		{
			if (mData.Count == 0)
			{
				this.Compute(series, null);
			}
			else
			{
				MAValue prevValue = null;
				if (prevValue == null)
				{
					// The last point carries the bar index to restart at and the Accum state saved
					// when it was built, so the recursive averages continue without rescanning
					// earlier bars.
					prevValue = mData.GetLastItem() as MAValue;
				}

				this.Compute(series, prevValue);
			}
		}

		public void Reset()
		{
			mData.Clear();
		}

		private void Compute(IBarDataSeries series, MAValue startpt)
		{
			// Every case receives the same start point; an unknown type is traced and leaves the
			// output unchanged.
			switch (mMAType)
			{
				case MovingAverageType.SMA:
					this.ComputeSMA(series, startpt);
					break;
				case MovingAverageType.EMA:
					this.ComputeEMA(series, startpt);
					break;
				case MovingAverageType.SMMA:
					this.ComputeSMMA(series, startpt);
					break;
				case MovingAverageType.LWMA:
					this.ComputeLWMA(series, startpt);
					break;
				case MovingAverageType.TMA:
					this.ComputeTMA(series, startpt);
					break;
				case MovingAverageType.WilderMA:
					this.ComputeWWMA(series, startpt);
					break;
				case MovingAverageType.LSMA:
					this.ComputeLSMA(series, startpt);
					break;
				case MovingAverageType.HMA:
					this.ComputeHMA(series, startpt);
					break;
				case MovingAverageType.Adaptive:
					this.ComputeAMA(series, startpt);
					break;
				default:
					Tracing.ErrorTrace(String.Format("MovingAverageType.{0} is not implemented or supported.", this.mMAType));
					break;
			}
		}

		#region Compute SMA
		private void ComputeSMA(IBarDataSeries series, MAValue startpt)
		{
			// Fewer bars than the window produces no output at all rather than a partial average.
			if (series.Count < Periods)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				// On resume, Accum holds the sum of the Periods - 1 prices before the stored bar,
				// so adding that bar's price restores the full window sum.
				Int32 sIdx = 0;
				Double dAccum = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
					dAccum = startpt.Accum;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					IBarDataPoint currDataPt = series[i];
					Double iCurrentClose = GetBarPrice(currDataPt);
					dAccum += iCurrentClose;

					// Sliding sum: from bar Periods - 1 on, dAccum holds exactly the last Periods
					// prices. With Periods 3 and prices 1, 2, 3, 4, bar 2 gives sum 6, average 2
					// and stored Accum 3; price 1 is then dropped, leaving 5, and bar 3 gives sum
					// 9 and average 3.
					if (i >= Periods - 1)
					{
						Double dAvg = dAccum / Periods;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						// Sample standard deviation of the window's prices around the average,
						// dividing by Periods - 1; a one-bar window has no spread and keeps 0.
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAvg, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						// The stored Accum excludes the current price so that resuming at this
						// index adds it back.
						mData.AddDataPoint(new MAValue(currDataPt.Time, dAvg, dStdDev, dAccum - iCurrentClose, i));

						// Drop the oldest price so that the next iteration begins with Periods - 1
						// prices.
						IBarDataPoint prevDataPt = series[i - Periods + 1];
						Double prevClose = GetBarPrice(prevDataPt);
						dAccum -= prevClose;
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeSMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute EMA
		private void ComputeEMA(IBarDataSeries series, MAValue startpt)
		{
			mData.BeginUpdate();
			try
			{
				// Smoothing weight; for Periods 3 it is 0.5, so each new price moves the average
				// half way toward itself.
				Double dFactor = 2.0 / (Periods + 1.0); // EMA conversion factor

				Int32 sIdx = 0;
				Double dAccum = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
					dAccum = startpt.Accum;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					IBarDataPoint currDataPt = series[i];
					Double iCurrentClose = GetBarPrice(currDataPt);

					// Bars before Periods - 1 produce nothing, and the first output is seeded with
					// the simple average of bars 0 through Periods - 1, so a short series yields
					// no points.
					if (i == Periods - 1)
					{
						Double dWorkingAccum = 0;

						for (Int32 j2 = 0; j2 < Periods; ++j2)
						{
							Double price = GetBarPrice(series[j2]);
							dWorkingAccum += price;
						}

						Double dAverage = dWorkingAccum / Periods;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAverage, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						// Accum holds the previous average (0 for the seed), which is what the
						// resume path needs to recompute this same bar.
						mData.AddDataPoint(new MAValue(currDataPt.Time, dAverage, dStdDev, dAccum, i));

						dAccum = dAverage;
					}
					else if (i > Periods - 1)
					{
						// Recursive step from the previous average in dAccum. With Periods 3, a
						// seed of 2 and a next price of 5 give (5 - 2) * 0.5 + 2 = 3.5.
						Double dEMA = ((iCurrentClose - dAccum) * dFactor) + dAccum;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								// The spread is measured around the EMA value, not around the
								// window mean.
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dEMA, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(currDataPt.Time, dEMA, dStdDev, dAccum, i));

						dAccum = dEMA;
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeEMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute Adaptive Moving Average
		private void ComputeAMA(IBarDataSeries series, MAValue startpt)
		{
			object fastSCValue = null;
			object slowSCValue = null;
			// Both settings must exist and be boxed Int32 values; otherwise nothing is computed
			// and the output stays as it was.
			if (!(mExConfig.TryGetValue("FastSCPeriods", out fastSCValue) && mExConfig.TryGetValue("SlowSCPeriods", out slowSCValue)
				&& fastSCValue is Int32 && slowSCValue is Int32))
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeAMA(), FastSCPeriods and/or SlowSCPeriods EX configuration not found or invalid. Unable to compute AMA.");
				return;
			}

			Int32 fastSCPeriods = (Int32)fastSCValue;
			Int32 slowSCPeriods = (Int32)slowSCValue;

			mData.BeginUpdate();
			try
			{
				// Smoothing constants built like the EMA factor; for example 2 fast periods give
				// 2/3 and 30 slow periods give 2/31.
				Double dFastSC = 2.0 / (fastSCPeriods + 1.0);
				Double dSlowSC = 2.0 / (slowSCPeriods + 1.0);

				Int32 sIdx = 0;
				Double dAccum = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
					dAccum = startpt.Accum;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					IBarDataPoint currDataPt = series[i];
					Double iCurrentClose = GetBarPrice(currDataPt);

					// Seeded like the EMA, with the simple average of the first Periods bars.
					if (i == Periods - 1)
					{
						Double dWorkingAccum = 0;

						for (Int32 j2 = 0; j2 < Periods; ++j2)
						{
							Double price = GetBarPrice(series[j2]);
							dWorkingAccum += price;
						}

						Double dAverage = dWorkingAccum / Periods;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAverage, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(currDataPt.Time, dAverage, dStdDev, dAccum, i));

						dAccum = dAverage;
					}
					else if (i > Periods - 1)
					{
						// Net change over Periods bars; bar i - Periods exists because this branch
						// runs only when i is at least Periods.
						IBarDataPoint prevDataPt = series[i - Periods];
						Double prevClose = GetBarPrice(prevDataPt);

						Double dChange = iCurrentClose - prevClose;
						Double dRangeSum = 0;
						// Sum of the Periods absolute bar-to-bar moves ending at bar i, that is,
						// how far the price travelled to make the net change.
						for (Int32 j = i; j > (i - Periods); --j)
						{
							IBarDataPoint dp = series[j];
							Double dClose = GetBarPrice(dp);

							IBarDataPoint prevDp = series[j - 1];
							Double prevClosej = GetBarPrice(prevDp);

							dRangeSum += Math.Abs(dClose - prevClosej);
						}
						// Efficiency ratio between 0 and 1; a flat window with no movement is
						// treated as 0 instead of dividing by zero.
						Double dER = dRangeSum == 0 ? 0 : Math.Abs(dChange) / dRangeSum;
						// Scale between the slow and fast constants, then square. With 2/3 and
						// 2/31, a ratio of 1 gives about 0.444 and a ratio of 0 about 0.0042, so
						// trending windows follow the price far more closely.
						Double dSC = (dER * (dFastSC - dSlowSC)) + dSlowSC;
						Double dSC2 = dSC * dSC;

						// Move from the previous value in dAccum toward the current price by the
						// squared constant.
						Double dAMA = dAccum + dSC2 * (iCurrentClose - dAccum);

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								Double avgp = GetBarPrice(series[i - j]);
								dStdDev += Math.Pow(avgp - dAMA, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(currDataPt.Time, dAMA, dStdDev, dAccum, i));

						dAccum = dAMA;
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeAMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute SMMA
		private void ComputeSMMA(IBarDataSeries series, MAValue startpt)
		{
			if (series.Count < Periods)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				Int32 sIdx = 0;
				Double dAvg = 0;
				Double dAccum = 0;
				// When taken, this resume path reads the stored point at DataIndex - 1 and
				// restores both its average and its running sum, which SMMA needs together.
				if (startpt != null && sIdx >= Periods)
				{
					sIdx = startpt.DataIndex - 1;
					MAValue prevpt = mData[sIdx] as MAValue;
					dAvg = prevpt.Avg;
					dAccum = prevpt.Accum;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					IBarDataPoint currDataPt = series[i];
					Double iCurrentClose = GetBarPrice(currDataPt);

					// Until the window is full only the sum grows; the first average, at bar
					// Periods - 1, is a plain mean.
					if (i < Periods - 1)
					{
						dAccum += iCurrentClose; // Accumulate days   0 _ Periods-1
					}
					else if (i == Periods - 1)
					{
						dAccum += iCurrentClose; // Accumulate days   0 _ Periods-1
						Double dCurrentAvg = dAccum / Periods;
	
						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dCurrentAvg, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(currDataPt.Time, dCurrentAvg, dStdDev, dAccum, i));

						dAvg = dCurrentAvg;
					}
					else if (i > Periods - 1)
					{
						// Instead of dropping the oldest price, the previous average is taken out
						// of the running sum. With Periods 3 and prices 1, 2, 3, 6, the seed sum
						// is 6 with average 2, then 6 - 2 + 6 = 10 gives 3.333.
						dAccum = dAccum - dAvg + iCurrentClose;

						Double dCurrentAvg = dAccum / Periods;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dCurrentAvg, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						// Accum here is the updated running sum, whereas EMA and WilderMA store
						// the previous average.
						mData.AddDataPoint(new MAValue(currDataPt.Time, dCurrentAvg, dStdDev, dAccum, i));
					
						dAvg = dCurrentAvg;
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeSMMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute LWMA
		private void ComputeLWMA(IBarDataSeries series, MAValue startpt)
		{
			if (series.Count < Periods)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				// Sum of the weights 1 through Periods; 6 for Periods 3.
				Double dDivisor = Periods * (Periods + 1) * 0.5; // Linear weight divisor

				Int32 sIdx = 0;
				// The weighted methods keep no running state, so resuming needs only the index and
				// Accum is stored as 0.
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					if (i >= Periods - 1)
					{
						Double dNumerator = 0;
						for (Int32 j = 0; j < Periods; ++j)
						{
							Double price = GetBarPrice(series[i - j]);
							// The newest bar gets weight Periods and the oldest gets 1. With
							// Periods 3 and prices 1, 2, 3: 3*3 + 2*2 + 1*1 = 14, divided by 6
							// gives 2.333.
							Int32 k = Periods - j;
							dNumerator += price * k;
						}

						Double dAvg = dNumerator / dDivisor;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAvg, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(series[i].Time, dAvg, dStdDev, 0, i));
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeLWMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute TMA
		private void ComputeTMA(IBarDataSeries series, MAValue startpt)
		{
			if (series.Count < Periods)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				// Build average weighting array
				// step 1) Weighted on triangle shape:  1 2 3 ... Mid Mid ... 4 3 2 1 
				Double[] daWeights = new double[Periods];
				// Weights rise and then fall and are indexed from the newest bar; the tent is
				// symmetric, so direction does not matter.
				Double dDivisor = 0; // Average weight divisor
				for (Int32 i = 0; i < Periods; i++)
				{
					// Periods / 2 is integer division: Periods 5 gives weights 1, 2, 3, 2, 1 with
					// divisor 9, Periods 4 gives 1, 2, 2, 1 with divisor 6, and Periods 1 gives a
					// single weight of 1.
					if (i < Periods / 2)
					{
						daWeights[i] = i + 1;
						dDivisor += daWeights[i];
					}
					else
					{
						daWeights[i] = Periods - i;
						dDivisor += daWeights[i];
					}
				}

				Int32 sIdx = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					if (i >= Periods - 1)
					{
						Double dSum = 0; // Sum of the product of weights and pricesi
						for (Int32 j = 0; j < Periods; ++j)
						{
							Double price = GetBarPrice(series[i - j]);
							// daWeights[j] pairs with series[i - j], so j = 0 is the current bar.
							dSum += price * daWeights[j];
						}

						Double dAvg = dSum / dDivisor;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAvg, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(series[i].Time, dAvg, dStdDev, 0, i));
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeTMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
}
		#endregion

		#region Compute Wilder Weighted MA
		private void ComputeWWMA(IBarDataSeries series, MAValue startpt)
		{
			mData.BeginUpdate();
			try
			{
				Int32 sIdx = 0;
				Double dAccum = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
					dAccum = startpt.Accum;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					IBarDataPoint currDataPt = series[i];
					Double iCurrentClose = GetBarPrice(currDataPt);

					// Seeded with the simple average of the first Periods bars, as in the EMA.
					if (i == Periods - 1)
					{
						Double dWorkingAccum = 0;

						for (Int32 j2 = 0; j2 < Periods; ++j2)
						{
							Double price = GetBarPrice(series[j2]);
							dWorkingAccum += price;
						}

						Double dAverage = dWorkingAccum / Periods;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAverage, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(currDataPt.Time, dAverage, dStdDev, dAccum, i));

						dAccum = dAverage;
					}
					else if (i > Periods - 1)
					{
						// The recursion keeps (Periods - 1)/Periods of the previous value. With
						// Periods 3, a seed of 2 and a next price of 5 give (5 + 2 * 2) / 3 = 3.
						Double dWWMA = ((iCurrentClose + dAccum * (Periods - 1)) / Periods);

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dWWMA, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						mData.AddDataPoint(new MAValue(currDataPt.Time, dWWMA, dStdDev, dAccum, i));

						dAccum = dWWMA;
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("ComputeWWMA.Compute(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute LSMA
		private void ComputeLSMA(IBarDataSeries series, MAValue startpt)
		{
			// The regression needs at least two points, so Periods 1 reaches the failure branch
			// below on the first bar.
			if (series.Count < Periods)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				Int32 sIdx = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					if (i >= Periods - 1)
					{
						IBarDataPoint currDataPt = series[i];

						// A fresh regression is fitted for every bar, to Periods points.
						LinearRegression regress = new LinearRegression();
						for (Int32 j = 0; j < Periods; ++j)
						{
							IBarDataPoint p = series[i - j];
							Double price = GetBarPrice(p);
							// x is the distance back from bar i, so x = 0 is the current bar and
							// the intercept a is the fitted price there; b is the change per bar
							// going back in time, so a rising market gives a negative b.
							regress.AddPoint(j, price);
						}

						regress.Compute();
						if (regress.Computed)
						{
							// The fields are repurposed: Avg holds the intercept, StdDev the
							// sample standard deviation of the window prices, and Accum the slope.
							mData.AddDataPoint(new MAValue(currDataPt.Time, regress.a, regress.StdDevY, regress.b, i));
						}
						else
						{
							Tracing.ErrorTrace("BarMovingAverage.ComputeLSMA(), Regression failed.");
							// Leaves the whole computation on the first failed fit; the finally
							// block still calls EndUpdate.
							return;
						}
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeLSMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		#region Compute HMA
		private void ComputeHMA(IBarDataSeries series, MAValue startpt)
		{
			// At least two periods are needed, since the shorter helper uses half of Periods.
			if (series.Count < Periods || Periods < 2)
			{
				return;
			}

			mData.BeginUpdate();
			try
			{
				// This is an computationally expensive indicator. 
				// It is best to create a helper LWMA objects and computes those MAs first.
				Int32 period2 = (Int32)Convert.ChangeType(Math.Truncate(Periods / 2.0), typeof(Int32));

				// Helpers are kept only when resuming; a full computation replaces them with new,
				// empty LWMA instances that use the same price type.
				if (startpt != null && mState != null && mState is BarMovingAverage[])
				{
					// ReUse Computation
				}
				else
				{
					BarMovingAverage a = new BarMovingAverage(MovingAverageType.LWMA, PriceType, Periods);
					// The half-length helper uses Periods / 2 truncated, for example 4 for Periods
					// 9.
					BarMovingAverage b = new BarMovingAverage(MovingAverageType.LWMA, PriceType, period2);
					mState = new BarMovingAverage[] { a, b };
				}

				BarMovingAverage wma1 = ((BarMovingAverage[])mState)[0];
				BarMovingAverage wma2 = ((BarMovingAverage[])mState)[1];

				// Each helper extends its own LWMA output; Update ignores the start time.
				wma1.Update(series, DateTime.MinValue);
				wma2.Update(series, DateTime.MinValue);

				// Convert.ChangeType to Int32 rounds to the nearest integer rather than
				// truncating: Periods 10 gives 3 and Periods 14 gives 4. wsper is the sum of the
				// weights 1 through that length.
				Int32 sper = (Int32)Convert.ChangeType(Math.Sqrt(Periods), typeof(Int32));
				Double wsper = ((sper) * (sper + 1)) / 2.0;
				Tracing.InfoTrace("BarMovingAverage.ComputeHMA(), P: {0}, n: {1}", Periods, sper);

				Int32 sIdx = 0;
				if (startpt != null)
				{
					sIdx = startpt.DataIndex;
				}

				for (Int32 i = sIdx; i < series.Count; ++i)
				{
					// oi counts bars from the end, 1 for the last bar. The helpers' outputs end on
					// the last bar, so index Data.Count - oi is bar i and subtracting j steps back
					// j bars; the check ensures sper earlier values exist in both helpers.
					Int32 oi = series.Count - i;
					if (wma1.Data.Count >= (oi + sper - 1) && wma2.Data.Count >= (oi + sper - 1))
					{
						Double dSum = 0;

						Double wv1 = 0;
						for (Int32 j = 0; j < sper; ++j)
						{
							wv1 = ((MAValue)wma1.Data[wma1.Data.Count - oi - j]).Value;
							Double wv2 = ((MAValue)wma2.Data[wma2.Data.Count - oi - j]).Value;
							// Each term is twice the half-length LWMA minus the full-length LWMA
							// at that bar, weighted from sper for the current bar down to 1;
							// dividing by wsper gives the HMA.
							Double dwp = 2 * wv2 - wv1;
							dSum += dwp * (sper - j);
						}
						Double dAvg = dSum / wsper;

						// Standard deviation. Use Bessel's correction.
						Double dStdDev = 0;
						if (Periods > 1)
						{
							for (Int32 j = 0; j < Periods; ++j)
							{
								// The check above implies i is at least Periods + sper - 2, which
								// keeps series[i - j] in range.
								dStdDev += Math.Pow(GetBarPrice(series[i - j]) - dAvg, 2);
							}
							dStdDev = dStdDev / (Periods - 1);
							dStdDev = Math.Sqrt(dStdDev);
						}

						// No running state is stored, so Accum is 0.
						mData.AddDataPoint(new MAValue(series[i].Time, dAvg, dStdDev, 0, i));
					}
				}
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("BarMovingAverage.ComputeLWMA(), Computation failed. {0}", excep);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		#endregion

		/// <summary>
		/// Uses the price type fixed at construction.
		/// </summary>
		private Double GetBarPrice(IBarDataPoint bar)
		{
			return GetBarPrice(bar, PriceType);
		}

		/// <summary>
		/// Computes in decimal and converts to double once at the end, and types not listed fall
		/// back to the close. With High 12, Low 8 and Close 11: Average gives 10, Typical 10.333
		/// and Weighted 10.5, with the close counted twice.
		/// </summary>
		public static Double GetBarPrice(IBarDataPoint bar, AvgPriceType priceType)
		{
			Decimal dClose = bar.Close;
			Decimal res = dClose;
			switch (priceType)
			{
				case AvgPriceType.Opening: res = bar.Open; break;
				case AvgPriceType.High: res = bar.High; break;
				case AvgPriceType.Low: res = bar.Low; break;
				case AvgPriceType.Closing: res = dClose; break;
				case AvgPriceType.Average: res = (bar.High + bar.Low) / 2; break;
				case AvgPriceType.Typical: res = (bar.High + bar.Low + dClose) / 3; break;
				case AvgPriceType.Weighted: res = (bar.High + bar.Low + dClose + dClose) / 4; break;
			}
			return (Double)res;
		}

		/// <summary>
		/// Output point: Value is the average, and each Compute method passes the bar index i,
		/// which Update later reads back as DataIndex to resume from.
		/// </summary>
		[DataPointExport("MA")]
		public class MAValue : DataPoint
		{
			/// <summary>
			/// Its meaning depends on the method: the partial window sum for SMA, the previous
			/// average for EMA, Adaptive and WilderMA, the running sum for SMMA, the slope for
			/// LSMA, and 0 for LWMA, TMA and HMA.
			/// </summary>
			public readonly Double Accum; // accumulated data for computation speed-up

			[DataValueExport("AVG", IsPrimary = true, IsMarketPrice = true)]
			public Double Avg { get { return this.Value; } }

			[DataValueExport("STDDEV", IsMarketPrice = false, FormatString = "{0:N2}")]
			public Double StdDev { get; }
			///-------------------------------------------------------------------------------------------------
			/// <summary>
			/// Constructor.
			/// </summary>
			/// <param name="time">	The time value component.</param>
			/// <param name="avg">	The moving average.</param>
			/// <param name="dev">	The standard deviation.</param>
			/// <param name="acc">	The previous day accumulated moving average.</param>
			/// <param name="idx">	The index of the data point in the series.</param>
			///-------------------------------------------------------------------------------------------------
			public MAValue(DateTime time, Double avg, Double dev, Double acc, Int32 idx)
				: base(time, avg, idx)
			{
				this.StdDev = dev;
				this.Accum = acc;
			}
		}
	}
}
