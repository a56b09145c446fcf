/*
 * Merges several data providers into one time-aligned series driven by the first provider added.
 * Count, time range, enumeration and every item lookup come from that provider, and each of its
 * points becomes a CombinedValue holding every provider's value at that point's time.
 * AddDataSource registers sources and hooks their update and subscription events, which are
 * re-raised with this object as sender until Dispose unhooks them. The DataDefinition is built
 * lazily from the sub-providers' definitions and is cleared on every registration.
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
	/// A data provider that returns values from one or more sources.
	/// </summary>
	class CombinedDataSource: IDataSource
	{
		/// <summary>
		/// Bundles the values of all providers at one time; index i follows the order providers
		/// were added, and Value and Time are read from entry 0, the driving provider.
		/// </summary>
		public class CombinedValue: IDataSourceValue, IDataPoint
		{
			private readonly DateTime mTime;
			private List<IDataPointValue> mValues = new List<IDataPointValue>();

			public CombinedValue(DateTime time, IDataPointValue[] values)
			{
				mTime = time;
				for (int i = 0; i < values.Length; i++)
				{
					mValues.Add(values[i]);
				}
			}

			public IDataPointValue this[int idx] => mValues[idx];

			public double Value => mValues[0].Value;

			public DateTime Time => mValues[0].Time;

			object IDataSourceValue.Value => this;
		}

		/// <summary>
		/// Walks the driving provider's enumerator and turns each point into a combined value;
		/// Current rebuilds it from every provider on each read, so repeated reads repeat the
		/// lookups.
		/// </summary>
		private class CombinedDataSourceEnumerator: IEnumerator
		{
			private CombinedDataSource mOwner;
			private IEnumerator mEnumerator;
			public CombinedDataSourceEnumerator(CombinedDataSource owner, IEnumerator enumerator)
			{
				mOwner = owner;
				mEnumerator = enumerator;
			}

			public object Current
			{
				get
				{
					IDataPointValue val = (IDataPointValue)mEnumerator.Current;
					return mOwner.GetCombinedValue(val.Time);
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

		public CombinedDataSource()
		{
			mName = "$$";
		}

		public CombinedDataSource(string name)
		{
			mName = name;
		}

		/// <summary>
		/// Unhooks the events from every provider; the flag makes a second call do nothing and
		/// stops later update events from being forwarded.
		/// </summary>
		public void Dispose()
		{
			if (!mIsDisposed)
			{
				mIsDisposed = true;
				foreach (IDataProvider dp in mDataProviders)
				{
					dp.Data.DataSourceUpdated -= provider_DataSourceUpdated;
					dp.Data.CheckSubscription -= provider_OnCheckSubscription;
				}
			}
		}

		/// <summary>
		/// List order decides which provider drives the series and each provider's index inside
		/// CombinedValue; a repeated name replaces the dictionary entry, but both providers stay in
		/// the lists. Clearing DD makes the next read rebuild the definition with the new fields.
		/// </summary>
		public void AddDataSource(string name, IDataProvider dp)
		{
			mDataProviders.Add(dp);
			mDataProviderNames.Add(name);
			mNamedDataProviders[name] = dp;

			dp.Data.DataSourceUpdated += provider_DataSourceUpdated;
			dp.Data.CheckSubscription += provider_OnCheckSubscription;
			DD = null;
		}

		public void AddDataSource(string name, IDataSource ds, DataDefinition dd)
		{
			// The source is wrapped so it can be stored as a provider; since the wrapper's Data is
			// the source itself, the events below are hooked on the source directly.
			IDataProvider dp = new SimpleDataProvider(ds, dd);
			mDataProviders.Add(dp);
			mDataProviderNames.Add(name);
			mNamedDataProviders[name] = dp;

			dp.Data.DataSourceUpdated += provider_DataSourceUpdated;
			dp.Data.CheckSubscription += provider_OnCheckSubscription;
			DD = null;
		}

		/// <summary>
		/// Looks up every provider at the exact time; only a miss in provider 0 yields null, while
		/// a miss in another provider leaves a null entry in the array. Each value must be an
		/// IDataPointValue or the cast throws.
		/// </summary>
		private CombinedValue GetCombinedValue(DateTime time)
		{
			IDataPointValue[] vals = new IDataPointValue[mDataProviders.Count];
			for (int i = 0; i < mDataProviders.Count; i++)
			{
				IDataSourceValue val = mDataProviders[i].Data[time];
				if (val == null && i == 0) return null;
				vals[i] = (IDataPointValue)val;
			}
			return new CombinedValue(vals[0].Time, vals);
		}

		void provider_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
		{
			if (!mIsDisposed)
			{
				DataSourceUpdated?.Invoke(this, e);
			}
		}

		void provider_OnCheckSubscription(object sender, CheckSubscriptionEventArgs e)
		{
			CheckSubscription?.Invoke(this, e);
		}

		private class SimpleDataProvider: IDataProvider
		{
			private readonly IDataSource mDataSource;
			private readonly DataDefinition mDataDefinition;

			public SimpleDataProvider(IDataSource ds, DataDefinition dd)
			{
				mDataSource = ds;
				mDataDefinition = dd;
				ds.DataSourceUpdated += Ds_DataSourceUpdated;
			}

			private void Ds_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
			{
				DataSourceUpdated?.Invoke(sender, e);
			}

			public DataDefinition DataDefinition => mDataDefinition;

			public IDataSource Data => mDataSource;

			public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
		}

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
		public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;
		/// <summary>
		/// Raises CheckSubscription with Subscribed as the starting answer so handlers can change
		/// it; with no handlers, or when a handler throws (the error is logged), the result is
		/// Unsubscribed.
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
					Tracing.ErrorTrace("CombinedDataSource.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e);
				}
			}
			return DataSeriesSubscriptionType.Unsubscribed;
		}

		#region IDataSource Members
		bool mIsDisposed = false;

		List<IDataProvider> mDataProviders = new List<IDataProvider>();
		List<string> mDataProviderNames = new List<string>();
		Dictionary<string, IDataProvider> mNamedDataProviders = new Dictionary<string, IDataProvider>();
		/// <summary>
		/// Count is 0 with no providers, but the indexers, lookups and enumerators read provider 0
		/// directly and throw until one is added.
		/// </summary>
		public int Count
		{
			get
			{
				if(mDataProviders.Count > 0)
				{
					return mDataProviders[0].Data.Count;
				}
				else
					return 0;
			}
		}

		public IDataSourceValue this[int index]
		{
			get
			{
				// A position is resolved in the driving provider and then looked up again by time
				// in all providers.
				IDataPointValue dpv = (IDataPointValue)mDataProviders[0].Data[index];
				return GetCombinedValue(dpv.Time);
			}
		}

		public IDataSourceValue this[System.DateTime dt]
		{
			get { return GetCombinedValue(dt); }
		}

		public TimeRange TimeRange
		{
			get
			{
				if(mDataProviders.Count > 0)
					return mDataProviders[0].Data.TimeRange;
				else
					return TimeRange.Empty;
			}
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			return new CombinedDataSourceEnumerator(this, mDataProviders[0].Data.GetEnumerator());
		}

		public IDataSourceValue GetFirstItem()
		{
			IDataPointValue dpv = (IDataPointValue)mDataProviders[0].Data.GetFirstItem();
			if (dpv == null) return null;
			return GetCombinedValue(dpv.Time);
		}

		public IDataSourceValue GetLastItem()
		{
			IDataPointValue dpv = (IDataPointValue)mDataProviders[0].Data.GetLastItem();
			if (dpv == null) return null;
			return GetCombinedValue(dpv.Time);
		}

		public IDataSourceValue GetNearestItem(System.DateTime dt)
		{
			IDataPointValue dpv = (IDataPointValue)mDataProviders[0].Data.GetNearestItem(dt);
			if (dpv == null) return null;
			return GetCombinedValue(dpv.Time);
		}

		public IDataSourceValue GetNextItem(System.DateTime dt)
		{
			IDataPointValue dpv = (IDataPointValue)mDataProviders[0].Data.GetNextItem(dt);
			if (dpv == null) return null;
			return GetCombinedValue(dpv.Time);
		}

		public System.Collections.IEnumerable GetPointsBetween(TimeRange range, RangeType rangetype)
		{
			return new DataPointRange(new CombinedDataSourceEnumerator(this, mDataProviders[0].Data.GetPointsBetween(range, rangetype).GetEnumerator()));
		}

		public IDataSourceValue GetPreceedingItem(System.DateTime dt)
		{
			IDataPointValue dpv = (IDataPointValue)mDataProviders[0].Data.GetPreceedingItem(dt);
			if (dpv == null) return null;
			return GetCombinedValue(dpv.Time);
		}

		/// <summary>
		/// Unlike the reads, purging reaches every provider so they stay aligned in time.
		/// </summary>
		public void PurgePointsFollowing(DateTime purgeTime)
		{
			for(int i = 0; i < mDataProviders.Count; i++)
			{
				mDataProviders[i].Data.PurgePointsFollowing(purgeTime);
			}
		}

		#endregion
		#endregion

		#region IDataProvider Members

		DataDefinition DD;
		string mName;

		public DataDefinition DataDefinition
		{
			get
			{
				// Each sub-field becomes a field prefixed with its provider's name, e.g. provider
				// "A" with field "Close" gives "A.Close"; only fields of provider 0 can be
				// primary.
				if(DD == null)
				{
					DD = new DataDefinition(mName, typeof(CombinedValue));
					for(int i = 0; i < mDataProviders.Count; i++)
					{
						string dname = mDataProviderNames[i];
						DataDefinition subDD = mDataProviders[i].DataDefinition;
						for(int j = 0; j < subDD.FieldCount; j++)
						{
							// Copies of the loop indexes are captured so each lambda reads its own
							// provider and field instead of the loop variables' final values.
							int dpIndex = i;
							int fldIndex = j;
							Func<CombinedValue, double> f = (v) =>
								{
									IDataPointValue dp = v[dpIndex];
									DataField df = subDD[fldIndex];
									object val = subDD.GetFieldValue(dp, df);
									// A missing field value reads as 0; any other value must be a
									// boxed double.
									if(val != null)
										return (double)val;
									else
										return 0;
								};
							DD.AddDataField(new DataField<CombinedValue, double>(dname + "." + subDD[j].Name, f, i == 0 && subDD[j].IsPrimary, subDD[j].FormatString, subDD[j].IsTickPrice, subDD[j].IsVisible));
						}

					}
				}
				return DD;
			}
		}

		public IDataSource Data => this;
		#endregion
	}
}
