using System;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies.Computations
{
	/// <summary>
	/// Computes the ultimate oscillator for a set of data
	/// </summary>
	internal class UltimateOscillator : IComputation
	{
		/// <summary>
		/// Data point definition for underlying DataSeries
		/// </summary>
		public static readonly DataDefinition DataDef;

		/// <summary>
		/// Data point value in the ultimate oscillator series is ULTValue 
		/// </summary>
		public class ULTValue : IDataPointValue
		{
			public ULTValue(DateTime time, double utl, int idx) {
				mTime = time;
				ULT = utl;
				DataIndex = idx;
			}

			// Time of data point
			private readonly DateTime mTime;

			// Ultimate oscillator value
			public readonly double ULT;

			// Index of this data point in the underlying TR series
			public readonly int DataIndex;

			public double Value { get { return ULT; } }
			public DateTime Time { get { return mTime; } }

			object IDataSourceValue.Value { get { return this; } }
		}

		private IDataProvider mProvider = null;
		private DataSeries mData = new DataSeries();
		private int mPeriods1 = 7; //In data source units
		private int mPeriods2 = 14; //In data source units
		private int mPeriods3 = 28; //In data source units

		private BarTR mTR = null;
		private Sum mBPSum1 = null;
		private Sum mBPSum2 = null;
		private Sum mBPSum3 = null;
		private Sum mTRSum1 = null;
		private Sum mTRSum2 = null;
		private Sum mTRSum3 = null;


		/// <summary>
		/// Construct computation with no storage location
		/// </summary>
		/// <param name="provider"></param>
		/// <param name="periods1"></param>
		/// <param name="periods2"></param>
		/// <param name="periods3"></param>
		public UltimateOscillator(IDataProvider provider, int periods1, int periods2, int periods3) {
			mProvider = provider;
			mPeriods1 = periods1;
			mPeriods2 = periods2;
			mPeriods3 = periods3;
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Construct computation with storage location
		/// </summary>
		/// <param name="provider"></param>
		/// <param name="periods1"></param>
		/// <param name="periods2"></param>
		/// <param name="periods3"></param>
		/// <param name="storage"></param>
		public UltimateOscillator(IDataProvider provider, int periods1, int periods2, int periods3, DataSeries storage)
		{
			mProvider = provider;
			mPeriods1 = periods1;
			mPeriods2 = periods2;
			mPeriods3 = periods3;
			mData = storage;
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Event triggered whenever a new data point is added to the DataSeries
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>
		/// The data source updated some data. Notify anyone listening to us of the change.
		/// </summary>
		/// <param name="e"></param>
		private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
		{
			if (DataSourceUpdated != null)
			{
				try
				{
					DataSourceUpdated(this, e);
				}
				catch (Exception exception)
				{
					Tracing.ErrorTrace("UltimateOscillator.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exception);
				}
			}
		}
		
		/// <summary>
		/// Recompute the ultimate oscillator
		/// </summary>
		public void ReCompute()
		{
			//TR
			mTR = new BarTR(mProvider);
			mBPSum1 = new Sum(mTR, mTR.DataDefinition["BP"], mPeriods1);
			mBPSum2 = new Sum(mTR, mTR.DataDefinition["BP"], mPeriods2);
			mBPSum3 = new Sum(mTR, mTR.DataDefinition["BP"], mPeriods3);
			mTRSum1 = new Sum(mTR, mTR.DataDefinition["TR"], mPeriods1);
			mTRSum2 = new Sum(mTR, mTR.DataDefinition["TR"], mPeriods2);
			mTRSum3 = new Sum(mTR, mTR.DataDefinition["TR"], mPeriods3);

			//Compute the dependent series
			mTR.ReCompute();
			mBPSum1.ReCompute();
			mBPSum2.ReCompute();
			mBPSum3.ReCompute();
			mTRSum1.ReCompute();
			mTRSum2.ReCompute();
			mTRSum3.ReCompute();

			// Builds the whole series from index 0, since a null start point means no previous
			// value to resume from.
			Compute(null);
		}

		/// <summary>
		/// Update the ultimate oscillator
		/// </summary>
		public void Update()
		{
			// An empty series means ReCompute has never run or Reset cleared it, so the dependent
			// studies may be null and must be rebuilt first.
			if (mData.Count == 0)
			{
				ReCompute();
			}
			else 
			{
				//Update Data
				mTR.Update();
				mBPSum1.Update();
				mBPSum2.Update();
				mBPSum3.Update();
				mTRSum1.Update();
				mTRSum2.Update();
				mTRSum3.Update();

				//Update our calculation
				ULTValue startpt = mData.GetLastItem() as ULTValue;
				// Computing starts again at the last stored bar's TR index, so that bar is
				// computed once more along with any newer bars.
				Compute(startpt);
			}
		}

		/// <summary>
		/// Reset the ultimate oscillator to its initial state
		/// </summary>
		public void Reset()
		{
			// Release resources from dependent studies
			if (mTR != null)
			{
				//TR
				mTR.Reset();
				mBPSum1.Reset();
				mBPSum2.Reset();
				mBPSum3.Reset();
				mTRSum1.Reset();
				mTRSum2.Reset();
				mTRSum3.Reset();

				//Release
				mTR = null;
				mBPSum1 = null;
				mBPSum2 = null;
				mBPSum3 = null;
				mTRSum1 = null;
				mTRSum2 = null;
				mTRSum3 = null;
			}

			// Release the ultimate oscillator data
			mData.Clear();
		}

		/// <summary>
		/// Compute the data set
		/// </summary>
		/// <param name="startpt">Updated data point (null to compute from scratch)</param>
		/// <returns></returns>
		private void Compute(ULTValue startpt)
		{
			// Get the TR data
			BarTR tr = mTR;
			// With no TR study or no TR bars there is nothing to compute, and the series is left
			// as it is.
			if (tr == null || tr.Data.Count < 1) return;

			// Get start index
			int startidx = 0;
			if (startpt != null) {
				startidx = startpt.DataIndex;
			}

			// Get data provider's set of data
			BarTR.TRValue currdata;

			// Add updated data points to our DataSeries
			mData.BeginUpdate();
			try
			{
				for (int idx = startidx; idx < tr.Data.Count; idx++)
				{
					// Get the current data point
					currdata = tr.Data[idx] as BarTR.TRValue;

					// Get dependent data
					Sum.SumValue bpsum1 = mBPSum1.Data[currdata.Time] as Sum.SumValue;
					// Each sum is looked up by the TR bar's time, so all six series must use the
					// same bar times.
					Sum.SumValue bpsum2 = mBPSum2.Data[currdata.Time] as Sum.SumValue;
					Sum.SumValue bpsum3 = mBPSum3.Data[currdata.Time] as Sum.SumValue;
					Sum.SumValue trsum1 = mTRSum1.Data[currdata.Time] as Sum.SumValue;
					Sum.SumValue trsum2 = mTRSum2.Data[currdata.Time] as Sum.SumValue;
					Sum.SumValue trsum3 = mTRSum3.Data[currdata.Time] as Sum.SumValue;

					// A bar is skipped when any sum has no value at its time, so the output can
					// start later than the TR data.
					if (bpsum1 != null && bpsum2 != null && bpsum3 != null &&
						trsum1 != null && trsum2 != null && trsum3 != null)
					{
						// A zero true-range sum would divide by zero, so the neutral midpoint 50
						// is stored in its place.
						if (trsum1.Sum == 0 || trsum2.Sum == 0 || trsum3.Sum == 0)
						{
							mData.AddDataPoint(new ULTValue(currdata.Time, 50, idx));
							continue;
						}

						//Actual Computation
						double avg1 = bpsum1.Sum / trsum1.Sum;
						double avg2 = bpsum2.Sum / trsum2.Sum;
						double avg3 = bpsum3.Sum / trsum3.Sum;
						// Weights are 4, 2 and 1, so the short period counts most; for example,
						// ratios 0.6, 0.5 and 0.4 give 2.4 + 1.0 + 0.4 = 3.8.
						double utl = 4 * avg1 + 2 * avg2 + avg3;
						// Dividing by the weight total of 7 scales the result to 0-100; 3.8 / 7 *
						// 100 is about 54.29.
						double ult = 100.0 * (utl / (4.0 + 2.0 + 1.0));
						mData.AddDataPoint(new ULTValue(currdata.Time, ult, idx));
					}
				}
			}
			catch (Exception exception)
			{
				// One failed bar ends the loop, but the finally block still closes the update
				// batch.
				Tracing.ErrorTrace("UltimateOscillator.Compute(), Computation failed. {0}", exception);
			}
			finally
			{
				mData.EndUpdate();
			}
		}

		/// <summary>
		/// Returns ultimate oscillator enumerator
		/// </summary>
		/// <returns></returns>
		public IEnumerator GetEnumerator()
		{
			return mData.GetEnumerator();
		}

		
		// Static data providing definition of data fields returned
		// by this study
		static UltimateOscillator()
		{
			DataDef = new DataDefinition("ULT", typeof(ULTValue));
			// The field is read from ULTValue.ULT and shown with two decimals.
			DataDef.AddDataField(new DataField<ULTValue, double>("ULT", v => v.ULT, true, "{0:N2}", false, true));
		}


		//
		// IDataProvider Implementation
		//
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}

		//
		// IDataProvider Implementation
		//
		public IDataSource Data
		{
			get { return mData; }	
		}
	}
}
