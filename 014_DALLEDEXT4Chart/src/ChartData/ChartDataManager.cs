/*
 * Keeps one shared loader per market and server data type, plus one profile handler per market,
 * creating them on demand and routing load requests, flushes and disposal through them. Callers
 * ask for bar series, profile data or loads; GetLoader turns the market and load arguments into a
 * key "MarketID;type", where the type comes from GetServerTypeForArgs, so charts with the same
 * market and server type share one loader. Loader and profile-handler events are re-raised as
 * DataLoadComplete. Both dictionaries are guarded by the lock on mLoaders, and once disposed most
 * public methods return early with empty results.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile.ChartData;

namespace DALLEDEX.T4Chart.ChartData
{
	internal class ChartDataManager : IDisposable
	{
		#region Member Variables

		/// <summary>
		/// Bar and trade loaders keyed by "MarketID;ChartDataType"; this dictionary is also the
		/// lock object that guards mProfileLoaders.
		/// </summary>
		readonly Dictionary<string, HostDataLoader> mLoaders = new Dictionary<string, HostDataLoader>();
		/// <summary>
		/// Profile handlers keyed by "MarketID;ProfileData", one per market, created by
		/// GetProfileData.
		/// </summary>
		readonly Dictionary<string, HostMarketHandler> mProfileLoaders = new Dictionary<string, HostMarketHandler>();
		bool mDisposed = false;
		#endregion

		#region Constructor

		public ChartDataManager()
		{
		}
		#endregion

		#region IDisposable Implementation

		public void Dispose()
		{
			// Setting the flag before Clear makes repeated Dispose calls do nothing and makes the
			// guarded public methods return early from then on.
			if (!mDisposed)
			{
				mDisposed = true;
				Clear();
			}
		}
		#endregion
		#region Public Event

		public event EventHandler<DataLoadEventArgs> DataLoadComplete;
		#endregion

		#region Public Properties

		public bool IsDisposed { get { return mDisposed;} }
		/// <summary>
		/// True when any loader in either dictionary has updates waiting for FlushDataUpdates;
		/// false once disposed.
		/// </summary>
		public bool NeedsFlush
		{
			get
			{
				if (mDisposed)
					return false;
				lock (mLoaders)
				{
					foreach (var loader in mLoaders.Values)
					{
						if (loader.NeedsFlush)
							return true;
					}
					foreach (var loader in mProfileLoaders.Values)
					{
						if (loader.NeedsFlush)
							return true;
					}
				}
				return false;

			}
		}
		#endregion

		#region Private Methods

		/// <summary>
		/// Disposes and drops every loader and profile handler without marking the manager
		/// disposed, so new loaders can still be created afterwards; an exception from a loader's
		/// Dispose is traced, not rethrown.
		/// </summary>
		public void Clear()
		{
			try
			{
				lock (mLoaders)
				{
					foreach (var loader in mLoaders.Values)
					{
						loader.Dispose();
					}
					mLoaders.Clear();

					foreach (var loader in mProfileLoaders.Values)
					{
						loader.Dispose();
					}
					mProfileLoaders.Clear();
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ChartDataManager.Clear(), Error diposing: {0}", e);
			}
		}

		public void ClearMarket(IMarket market)
		{
			// Unwrap a proxy first, because loaders hold the concrete market and the match below
			// compares markets by reference.
			market = GetConcreteMarket(market);
			lock (mLoaders)
			{
				// Matches are collected first and removed in a separate pass, since removing from
				// a Dictionary while enumerating its Values throws InvalidOperationException.
				List<HostDataLoader> marketLoaders = new List<HostDataLoader>();
				foreach (var loader in mLoaders.Values)
				{
					if (loader.Market == market)
					{
						marketLoaders.Add(loader);
					}
				}
				foreach (var marketLoader in marketLoaders)
				{
					// The key is rebuilt from the loader's own market and data type rather than
					// looked up.
					mLoaders.Remove(GetLoaderId(marketLoader));
				}
				foreach (var marketLoader in marketLoaders)
				{
					marketLoader.Dispose();
				}

				List<HostMarketHandler> profileLoaders = new List<HostMarketHandler>();
				foreach (var loader in mProfileLoaders.Values)
				{
					if (loader.Market == market)
					{
						profileLoaders.Add(loader);
					}
				}
				foreach (var profileLoader in profileLoaders)
				{
					mProfileLoaders.Remove(GetLoaderId(profileLoader));
				}
				foreach (var profileLoader in profileLoaders)
				{
					profileLoader.Dispose();
				}
			}
		}
		/// <summary>
		/// Calls FlushDataUpdates on every loader and profile handler under the lock and returns
		/// the combined flag; false once disposed.
		/// </summary>
		public bool FlushDataUpdates()
		{
			if (mDisposed)
				return false;
			bool flushed = false;
			lock (mLoaders)
			{
				foreach (var loader in mLoaders.Values)
				{
					flushed |= loader.FlushDataUpdates();
				}
				foreach (var loader in mProfileLoaders.Values)
				{
					flushed |= loader.FlushDataUpdates();
					flushed = true;
				}
			}
			return flushed;
		}

		/// <summary>
		/// Disposes bar loaders that report no subscriptions, removing them by their ID; profile
		/// handlers are left in place.
		/// </summary>
		private void ClearUnusedLoaders()
		{
			List<HostDataLoader> loadersToRemove = new List<HostDataLoader>();
			lock (mLoaders)
			{
				foreach (var loader in mLoaders.Values)
				{
					var anySubscribers = loader.HasSubscriptions();
					if (!anySubscribers)
					{
						Tracing.InfoTrace("ChartDataManager.ClearUnusedLoaders(), Loader [{0}] has no data subscriptions, disposing of it.", loader.ID);
						loadersToRemove.Add(loader);   
					}
				}
				foreach (var loader in loadersToRemove)
				{
					mLoaders.Remove(loader.ID);
					loader.Dispose();
				}
			}
		}
		/// <summary>
		/// Flushes buffered trades from every bar loader and merges the results into the earliest
		/// forward time and the union of tick ranges. For example, loaders reporting 10:02 with
		/// range 100-101 and 10:01 with range 99-100 give 10:01 and 99-101. With no loaders, or
		/// once disposed, the result is DateTime.MaxValue with an empty range.
		/// </summary>
		public FlushResult FlushLiveTicks()
		{
			if (mDisposed)
				return new FlushResult(DateTime.MaxValue, Range<double>.Empty);
			DateTime earliest = DateTime.MaxValue;
			Range<double> tickRange = Range<double>.Empty;
			lock (mLoaders)
			{
				foreach (var loader in mLoaders.Values)
				{
					var result = loader.FlushTrades();
					earliest = result.DateTimeFwd < earliest ? result.DateTimeFwd : earliest;
					tickRange = tickRange.Expanded(result.TickRange);
				}
				// Profile handlers are flushed as well, but they add nothing to the returned time
				// or range.
				foreach (var loader in mProfileLoaders.Values)
				{
					loader.FlushDataUpdates();
				}
			}
			return new FlushResult(earliest, tickRange);
		}

		//  Market is irrelevant for most data loader types, but it is necessary for mProfileLoaders.
		//  We could get it from args.Session.Market, but this is not always set, and all callers pass it.

		public BarDataSeries GetBarSeries(IMarket market, DataLoadArgs args)
		{
			if (mDisposed)
				return null;
			// After unwrapping a proxy, a null or EmptyMarket yields null rather than a loader;
			// otherwise the loader is created on first request.
			market = GetConcreteMarket(market);
			if (market == null || market is EmptyMarket)
				return null;
			var loader = GetLoader(market, args, true);
			return loader != null ? loader.GetBarDataSeries(args) : null;
		}

		/// <summary>
		/// Returns the shared loader for this market and server data type, creating it and
		/// subscribing to its updates when create is true; returns null when it doesn't exist and
		/// create is false, or when the lookup throws.
		/// </summary>
		HostDataLoader GetLoader(IMarket market, DataLoadArgs args, bool create)
		{
			DataLoadArgs useArgs = args;
			BarInterval base_interval = args.GetExConfig("BaseInterval") as BarInterval;
			//  If argument specifies a build interval, generate bars rather than requesting from server
			if (base_interval != null)
			{
				// The server type, and so the loader key, then comes from the base interval
				// instead of the requested one.
				useArgs = args.With(ChartType.Bar, base_interval, null);
			}

			ChartDataType type = GetServerTypeForArgs(useArgs);
			string loaderID = GetLoaderId(market, useArgs);
			try
			{
				lock (mLoaders)
				{
					if (mLoaders.ContainsKey(loaderID))
					{
						HostDataLoader loader = mLoaders[loaderID];
						return loader;
					}

					if (create)
					{
						HostDataLoader new_loader = new HostDataLoader(loaderID, market, type);

						mLoaders.Add(loaderID, new_loader);
						// Subscribed only here, when the loader is first added, so each loader
						// raises DataLoadComplete through this manager once per update.
						new_loader.DataSeriesUpdated += mHostDataLoader_DataSeriesUpdated;
						return new_loader;
					}
					return null;
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ChartDataManager.GetLoader(), Error: {0}", e);
				return null;
			}
		}
		/// <summary>
		/// Gets or creates the market's profile handler and queues a load for loadTradeDate on
		/// every call, even when the handler already exists, then returns the handler's HostData.
		/// </summary>
		public HostData GetProfileData(IMarket market, DateTime loadTradeDate)
		{
			if (mDisposed)
				return null;
			market = GetConcreteMarket(market);

			if (market == null || market is EmptyMarket)
				return null;
			string loadId = string.Format("{0};{1}", market.MarketID, ChartDataType.ProfileData);
			HostMarketHandler loader = null;
			lock (mLoaders)
			{
				if (mProfileLoaders.ContainsKey(loadId))
				{
					loader = mProfileLoaders[loadId];
				}
				else
				{
					HostData data = new HostData(market, 1);
					loader = new HostMarketHandler(data, market, ChartDataRequestApplication.Chart);
					loader.MarketDataLoaded += ProfileLoader_MarketDataLoaded;
					mProfileLoaders[loadId] = loader;
				}
			}
			// Queued after the lock is released, so the dictionary lock isn't held while the
			// request is made.
			loader.QueueDataRequest(loadTradeDate);
			return loader.HostData;
		}
		public void RequestLoadData(IMarket market, DataLoadArgs args, DateTime requestedtime)
		{
			Tracing.DataTrace("ChartDataManager.RequestLoadData(), Market: {0}, Interval: {1}, Session: {2} Requested Time: {3}", market.Description, args.BarInterval, args.Session, requestedtime);

			
			if (mDisposed)
			{
				return;
			}
			market = GetConcreteMarket(market);
			if (market == null || market is EmptyMarket)
				return;

			// Creating the loader here also makes it part of the set that the other
			// RequestLoadData overload reloads.
			var loader = GetLoader(market, args, true);
			if (loader != null)
			{
				loader.QueueDataRequest(requestedtime);
			}
		}
		/// <summary>
		/// Queues a request for requestedtime on every bar loader; profile handlers are not
		/// included.
		/// </summary>
		public void RequestLoadData(DateTime requestedtime, bool notify)
		{
			Tracing.DataTrace("ChartDataManager.RequestLoadData(), Requested Time: {0}, notify: {1}", requestedtime, notify);
			if (mDisposed)
			{
				return;
			}

			lock (mLoaders)
			{
				foreach (HostDataLoader loader in mLoaders.Values)
				{
					var newData = loader.QueueDataRequest(requestedtime);

					if (!newData && notify)
					{
						//  Still need to signal any subscribers if there was nothing to
						//  load - this is important because some charts won't have any data
						//  on symbol change, and won't load until they are signalled.
						if (DataLoadComplete != null)
						{
							var eargs = new DataLoadEventArgs(loader.Market, loader.IsLoadStalled, loader.IsNotPermissioned);
							// DataLoadComplete handlers run while the mLoaders lock is held; an
							// exception from one is traced so the remaining loaders are still
							// processed.
							try
							{
								DataLoadComplete(this, eargs);
							}
							catch (Exception e)
							{
								Tracing.ErrorTrace("ChartDataManager.RequestLoadData(), DataLoadComplete handler raised unhandled exception: {0}", e);
							}
						}
					}
				}

            }
		}
		/// <summary>
		/// Passes create as false so a check never creates a loader; a stalled load counts as
		/// pending.
		/// </summary>
		public bool IsDataPending(IMarket market, DataLoadArgs args)
		{
			if (mDisposed)
			{
				return false;
			}
			market = GetConcreteMarket(market);
			if (market == null || market is EmptyMarket)
				return false;

			HostDataLoader loader = GetLoader(market, args, false);
			if (loader != null)
				return loader.DataPending || loader.IsLoadStalled;
			else
				return false;
		}

		//  Special method for loading initial quote snapshots when the chart
		//  moves to scale out before data. At this point, we don't know how
		//  far back to go - we just know we want initial conditions for the
		//  next trade date. This fulfills that request.
		public void RequestLoadNextTradeDate(IMarket market, DataLoadArgs args, DateTime scaletime)
		{
			if (mDisposed)
			{
				return;
			}
			market = GetConcreteMarket(market);
			if (market == null || market is EmptyMarket)
				return;

			// Steps back a day at a time until GetTradeDate maps the date to itself, and hands
			// that date to the loader.
			DateTime tradedate = market.GetTradeDate(scaletime);
			while (tradedate != market.GetTradeDate(tradedate))
				tradedate = tradedate.AddDays(-1.0);

			var loader = GetLoader(market, args, true);
			if (loader != null)
			{
				loader.LoadNextTradeDate(tradedate);
			}
		}

		#endregion

		#region Event Handlers

		/// <summary>
		/// Re-raises a loader's update as DataLoadComplete with its market, stall state and
		/// permission state.
		/// </summary>
		void mHostDataLoader_DataSeriesUpdated(object sender, EventArgs e)
		{
			if (mDisposed)
			{
				return;
			}
			var loader = sender as HostDataLoader;
			if (DataLoadComplete != null)
			{
				DataLoadComplete(this, new DataLoadEventArgs(loader.Market, loader.IsLoadStalled, loader.IsNotPermissioned));
			}
		}

		void ProfileLoader_MarketDataLoaded(object sender, EventArgs e)
		{
			if (mDisposed)
			{
				return;
			}
			var profileLoader = sender as HostMarketHandler;
			if (DataLoadComplete != null)
			{
				// Profile handlers pass no permission state, so NoPermission is always false for
				// them.
				DataLoadComplete(this, new DataLoadEventArgs(profileLoader.Market, profileLoader.IsLoadStalled, false));
			}
		}
		#endregion

		#region Utility Methods

		/// <summary>
		/// Unwraps a single ProxyMarket level; any other value, null included, passes through
		/// unchanged.
		/// </summary>
		IMarket GetConcreteMarket(IMarket market)
		{
			if (market is ProxyMarket)
			{
				market = (market as ProxyMarket).Market;
			}
			return market;
		}
		/// <summary>
		/// Builds the dictionary key; for example, a market with MarketID X, a Minute interval and
		/// an empty session gives "X;OneMinuteBar".
		/// </summary>
		string GetLoaderId(IMarket market, DataLoadArgs args)
		{
			ChartDataType type = GetServerTypeForArgs(args);
			string loaderID = string.Format("{0};{1}", market.MarketID, type);
			return loaderID;
		}
		string GetLoaderId(HostDataLoader loader)
		{
			string loaderID = string.Format("{0};{1}", loader.Market.MarketID, loader.DataType);
			return loaderID;
		}
		string GetLoaderId(HostMarketHandler loader)
		{
			string loaderID = string.Format("{0};{1}", loader.Market.MarketID, loader.DataType);
			return loaderID;
		}

		/// <summary>
		/// Without a session, each time interval maps to its own server bar size and week, month
		/// and year reuse daily bars; with a session, every interval from minute up maps to
		/// one-minute bars. Tick, range, volume, Renko and point-and-figure charts, and any
		/// unlisted interval, use raw trades. For example, Hour gives OneHourBar without a session
		/// and OneMinuteBar with one, so the two get different loaders.
		/// </summary>
		ChartDataType GetServerTypeForArgs(DataLoadArgs args)
		{
			if (args.Session.IsEmpty)
			{
				switch (args.BarInterval.Interval)
				{
					case ChartInterval.Tick:
					case ChartInterval.TickRange:
					case ChartInterval.Volume:
					case ChartInterval.Renko:
					case ChartInterval.PointAndFigure:
						return ChartDataType.Trade;
					case ChartInterval.Second:
						return ChartDataType.OneSecondBar;
					case ChartInterval.Minute:
						return ChartDataType.OneMinuteBar;
					case ChartInterval.Hour:
						return ChartDataType.OneHourBar;
					case ChartInterval.Day:
						return ChartDataType.OneDayBar;
					case ChartInterval.Week:
						return ChartDataType.OneDayBar;
					case ChartInterval.Month:
						return ChartDataType.OneDayBar;
					case ChartInterval.Year:
						return ChartDataType.OneDayBar;
				}
				return ChartDataType.Trade;
			}
			switch (args.BarInterval.Interval)
			{
				case ChartInterval.Tick:
				case ChartInterval.TickRange:
				case ChartInterval.Volume:
				case ChartInterval.Renko:
				case ChartInterval.PointAndFigure:
					return ChartDataType.Trade;
				case ChartInterval.Second:
					return ChartDataType.OneSecondBar;
				case ChartInterval.Minute:
				case ChartInterval.Hour:
				case ChartInterval.Day:
				case ChartInterval.Week:
				case ChartInterval.Month:
				case ChartInterval.Year:
					return ChartDataType.OneMinuteBar;
			}
			return ChartDataType.Trade;
		}
		#endregion

		#region debugging

		/// <summary>
		/// Writes each bar loader's state to the trace, or a single line when there are none;
		/// profile handlers are not dumped.
		/// </summary>
		public void DumpToTrace()
		{
			lock (mLoaders)
			{
				if (mLoaders.Count == 0)
				{
					Tracing.InfoTrace("ChartDataManager(), 0 Loaders");
				}
				else
				{
					foreach (var loader in mLoaders.Values)
					{
						loader.DumpToTrace();
					}
				}
			}
		}
		#endregion
	}
	/// <summary>
	/// Payload of DataLoadComplete: the concrete market whose load finished, whether its load is
	/// stalled and whether it lacks permission.
	/// </summary>
	internal sealed class DataLoadEventArgs : EventArgs
	{
		public readonly bool IsStalled;
		public readonly bool NoPermission;
		public readonly IMarket Market;

		public DataLoadEventArgs(IMarket market, bool stalled, bool nopermission)
		{
			Market = market;
			IsStalled = stalled;
			NoPermission = nopermission;
		}
	}
}
