/*
 * Wraps one data source and exposes each of its items as a RoundedValue whose value is one chosen
 * field snapped to the nearest multiple of a base. Every item read and enumeration passes through
 * to the wrapped source and is converted on the way out by GetRoundedValue. Count, time range and
 * purging go straight through unchanged. Update and subscription events of the wrapped source are
 * re-raised with the wrapper as sender from construction until Dispose.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Grid.Types;


namespace DALLEDEX.T4Chart.DataProvider.Specialized
{
	/// <summary>
	/// A data source that rounds a field of another source to a multiple of a base.
	/// </summary>
	class RoundingDataSourceWrapper: IDataSource, IDataProvider
	{
		/// <summary>
		/// Keeps only the source item's time and the rounded number; IDataSourceValue.Value returns
		/// the object itself rather than the number.
		/// </summary>
		public class RoundedValue: IDataSourceValue, IDataPoint
		{
			private readonly DateTime mTime;
			public readonly double Rounded;

			public RoundedValue(DateTime time, double value)
			{
				mTime = time;
				Rounded = value;
			}

			public double Value
			{
				get
				{
					return Rounded;
				}
			}

			public DateTime Time
			{
				get
				{
					return mTime;
				}
			}

			object IDataSourceValue.Value
			{
				get
				{
					return this;
				}
			}
		}

		/// <summary>
		/// Current converts the wrapped item on each read; an item that is not an IDataSourceValue
		/// arrives as null and so yields null.
		/// </summary>
		private class RoundedDataSourceEnumerator: IEnumerator
		{
			private RoundingDataSourceWrapper mOwner;
			private IEnumerator mEnumerator;
			public RoundedDataSourceEnumerator(RoundingDataSourceWrapper owner, IEnumerator enumerator)
			{
				mOwner = owner;
				mEnumerator = enumerator;
			}

			public object Current
			{
				get
				{
					IDataSourceValue val = mEnumerator.Current as IDataSourceValue;
					return mOwner.GetRoundedValue(val);
				}
			}

			public bool MoveNext()
			{
				return mEnumerator.MoveNext();
			}

			public void Reset()
			{
				mEnumerator.Reset();
			}
		}

		#region IDataProvider Members
		IDataSource mSource;
		DataField mBaseField;
		double mBase;
		bool mIsTickPrice;

		bool mIsDisposed = false;

		public RoundingDataSourceWrapper(IDataSource src, DataField basefield, double roundingbase, bool istickprice)
		{
			mSource = src;
			mBaseField = basefield;
			mBase = roundingbase;
			mIsTickPrice = istickprice;

			mSource.DataSourceUpdated += mSource_DataSourceUpdated;
			mSource.CheckSubscription += mSource_OnCheckSubscription;
		}

		/// <summary>
		/// After Dispose update events are no longer forwarded; the flag makes repeated calls do
		/// nothing.
		/// </summary>
		public void Dispose()
		{
			if (!mIsDisposed)
			{
				mIsDisposed = true;
				mSource.DataSourceUpdated -= mSource_DataSourceUpdated;
				mSource.CheckSubscription -= mSource_OnCheckSubscription;
			}
		}

		void mSource_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
		{
			if (!mIsDisposed && DataSourceUpdated != null)
			{
				DataSourceUpdated(this, e);
			}
		}

		/// <summary>
		/// Handlers receive the same args object, so any subscription answer they set is seen by
		/// whoever raised the check on the wrapped source.
		/// </summary>
		void mSource_OnCheckSubscription(object sender, CheckSubscriptionEventArgs e)
		{
			if (this.CheckSubscription != null)
			{
				CheckSubscription(this, e);
			}
		}

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;

		/// <summary>
		/// Starts from Subscribed so handlers can change it; no handlers, or a handler that throws
		/// (logged), gives Unsubscribed.
		/// </summary>
		public DataSeriesSubscriptionType GetSubscriptionState()
		{
			if(CheckSubscription != null)
			{
				try
				{
					CheckSubscriptionEventArgs args = new CheckSubscriptionEventArgs(this, DataSeriesSubscriptionType.Subscribed);
					CheckSubscription(this, args);
					return args.Subscription;
				}
				catch(Exception e)
				{
					Tracing.ErrorTrace("RoundingDataSourceWrapper.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e);
				}
			}
			return DataSeriesSubscriptionType.Unsubscribed;
		}

		#region IDataSource Members


		public int Count
		{
			get
			{
				return mSource.Count;
			}
		}

		public IDataSourceValue this[int index]
		{
			get
			{
				IDataSourceValue val = mSource[index];
				return GetRoundedValue(val);
			}
		}
		public IDataSourceValue this[System.DateTime dt]
		{
			get
			{
				IDataSourceValue val = mSource[dt];
				return GetRoundedValue(val);
			}
		}
		public TimeRange TimeRange
		{
			get { return mSource.TimeRange; }
		}

		public IDataSourceValue GetFirstItem()
		{
			IDataSourceValue val = mSource.GetFirstItem();
			return GetRoundedValue(val);
		}

		public IDataSourceValue GetLastItem()
		{
			IDataSourceValue val = mSource.GetLastItem();
			return GetRoundedValue(val);
		}

		public IDataSourceValue GetNextItem(System.DateTime dt)
		{
			IDataSourceValue val = mSource.GetNextItem(dt);
			return GetRoundedValue(val);
		}

		public IDataSourceValue GetPreceedingItem(System.DateTime dt)
		{
			IDataSourceValue val = mSource.GetPreceedingItem(dt);
			return GetRoundedValue(val);
		}

		public IDataSourceValue GetNearestItem(System.DateTime dt)
		{
			IDataSourceValue val = mSource.GetNearestItem(dt);
			return GetRoundedValue(val);
		}

		public System.Collections.IEnumerable GetPointsBetween(TimeRange range, RangeType rangetype)
		{
			return new DataPointRange(new RoundedDataSourceEnumerator(this, mSource.GetPointsBetween(range, rangetype).GetEnumerator()));
		}

		public void PurgePointsFollowing(DateTime purgeTime)
		{
			mSource.PurgePointsFollowing(purgeTime);
		}

		#endregion

		/// <summary>
		/// Divides the field by the base, rounds to a whole number with midpoints away from zero
		/// and multiplies back: with base 0.25, 10.37 gives 41.48, then 41, then 10.25, and 10.375
		/// gives 41.5, then 42, then 10.5. A null item or a base of 0 yields null; the field value
		/// must be a boxed double or the cast throws.
		/// </summary>
		RoundedValue GetRoundedValue(IDataSourceValue dsval)
		{
			if(dsval != null && mBase != 0)
			{
				double baseval = (double)mBaseField.GetFieldValue(dsval);
				RoundedValue rv = new RoundedValue(dsval.Time, Math.Round(baseval / mBase, 0, MidpointRounding.AwayFromZero) * mBase);
				return rv;
			}
			else
			{
				return null;
			}
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			return new RoundedDataSourceEnumerator(this, mSource.GetEnumerator());
		}

		DataDefinition DD;
		/// <summary>
		/// Built once on first read with one primary, visible field named ROUNDED; its tick-price
		/// flag comes from the constructor.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get
			{
				if(DD == null)
				{
					DD = new DataDefinition("$Round", typeof(RoundedValue));
					DD.AddDataField(new DataField<RoundedValue, double>("ROUNDED", (v) => v.Rounded, true, "", mIsTickPrice, true));
				}
				return DD;
			}
		}

		/// <summary>
		/// The wrapper is its own source, so the provider and source views are the same object.
		/// </summary>
		public IDataSource Data
		{
			get
			{
				return this;
			}
		}
		#endregion
	}
}
