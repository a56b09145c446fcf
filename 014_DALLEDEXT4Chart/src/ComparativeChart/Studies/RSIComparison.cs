using System;
using System.Collections.Generic;
using DALLEDEX.T4Grid.Configuration;
using System.ComponentModel;
using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ComparativeChart.Chart.Data;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.ChartData;
using DataPoint = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataPoint;
using DataSeries = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataSeries;


namespace DALLEDEX.T4Chart.ComparativeChart.Studies
{
	/// <summary>
	/// class RSIComparison
	/// </summary>
	[Comparison("RSI", 50, "Relative Strength Index (RSI)", "Compares the Relative Strength Index (RSI) of multiple markets.", true),
	Configurable("RSI", "Relative Strength Index (RSI).")]
	internal class RSIComparison : Comparison, IConfigurable
	{
		/// <summary>
		/// Backs the Periods property; the default of 14 matches the DefaultValue attribute on
		/// Periods.
		/// </summary>
		private int mRSIPeriods = 14;
		Dictionary<string, BarRSI> mDataModels = new Dictionary<string, BarRSI>();

		/// <summary>
		/// Constructor
		/// </summary>
		public RSIComparison(ChartPanel panel, ChartPlot chart) : base(panel, chart)
		{
		}

		/// <summary>
		/// Gets or sets the Periods
		/// </summary>
		[PropertyConfig("Periods", "The number of periods to compute the index over.", 0, MinValue = 1, MaxValue = 500)]
		[DefaultValue(14)]
		public int Periods
		{
			get { return mRSIPeriods; }
			set
			{
				// Recomputing only on a real change keeps setting the same value from throwing
				// away every cached model.
				bool b = (mRSIPeriods != value);
				mRSIPeriods = value;
				if (b)
				{
					// The cached models were built with the old period, so all of them must be
					// rebuilt.
					ReComputeData();
				}
			}
		}

		/// <summary>
		/// Get object name.
		/// </summary>
		public string ObjectName { get { return "RSI"; } }
		/// <summary>
		/// Get object id.
		/// </summary>
		public string ObjectId { get { return this.Id; } }
		/// <summary>
		/// Get object category.
		/// </summary>
		public string Category { get { return this.Panel.Category; } }

		/// <summary>
		/// Called to filter a property from being added to the settings by default (if Configurable.UseDefaultSettings is true).
		/// </summary>
		/// <param name="propertyname">The name of the property.</param>
		/// <returns>True to filter the property from the settings; false otherwise.</returns>
		public bool FilterProperty(string propertyname)
		{
			return false;
		}
		/// <summary>
		/// Called to check if a property is enabled.
		/// </summary>
		/// <param name="propertyname">The name of the property.</param>
		/// <returns>True if the property is enabled; False otherwise.</returns>
		public bool IsEnabled(string propertyname)
		{
			return true;
		}

		/// <summary>
		///  Called when initializing the chart.
		/// </summary>
		protected override void OnInitChart()
		{
			var chartOptions = this.Chart.ChartOptions;
			// The value axis is symmetric about zero, like the ROC panel.
			chartOptions.ValueAxis.ScaleOptions.BehaviorOptions |= ValueScaleOptions.ScaleBehavior.ScaleSymmetric;
			chartOptions.ValueAxis.LabelFormatSpec = "{0:N2}";

			this.Chart.ValueScaleRangeLocked = false;
		}

		/// <summary>
		/// Called when recomputing the data.
		/// </summary>
		protected override void OnReComputeData()
		{
			// Clearing the cache forces OnUpdateData to build fresh models with the current period
			// for every market.
			mDataModels.Clear();
			this.OnUpdateData();
		}
		/// <summary>
		/// Called to compute real-time updates to the data.
		/// </summary>
		protected override void OnUpdateData()
		{
			DataModel chartdata = this.Chart.DataModel;
			// The chart is emptied first, so with no markets the panel shows nothing.
			chartdata.Clear();
			if (Markets == null || Markets.Count == 0)
			{
				return;
			}

			//git list of market idss that are now removed, then reomve them.
			Dictionary<string, string> dupmarkids = new Dictionary<string, string>();
			// Every cached market id starts as a removal candidate; ids still in Markets are
			// struck off below.
			foreach (string key in mDataModels.Keys)
			{
				dupmarkids[key] = key;
			}
			foreach (IMarket m in Markets)
			{
				if (!mDataModels.ContainsKey(m.MarketID))
				{
					var bardata = Panel.GetBarData(m);
					// A market seen for the first time gets a full computation; known markets only
					// take an incremental Update.
					BarRSI datamodel = new BarRSI(bardata, mRSIPeriods);
					mDataModels[m.MarketID] = datamodel;
					datamodel.ReCompute();
				}
				else
				{
					BarRSI datamodel = mDataModels[m.MarketID];
					datamodel.Update();
				}

				if (dupmarkids.ContainsKey(m.MarketID))
				{
					dupmarkids.Remove(m.MarketID);
				}

			}
			//remove dup ids
			foreach (string key in dupmarkids.Keys)
			{
				// Models for markets no longer in the list are dropped, so a re-added market is
				// computed from scratch.
				if (mDataModels.ContainsKey(key))
				{
					mDataModels.Remove(key);
				}
			}

			//now update data series.
			if (Panel.ComparisonType == ComparisonType.Current)
			{
				DataSeries data = null;
				// The single series is reused only if it is the RSI series; anything else is
				// replaced.
				if (chartdata.SeriesCount != 1 || chartdata.Series[0].SeriesName != "Relative Strength Index (RSI)")
				{
					chartdata.Clear();
					data = new DataSeries("Relative Strength Index (RSI)");
					chartdata.Add(data);
				}
				else
				{
					data = chartdata.Series[0];
				}
				data.Clear();
				foreach (IMarket m in Markets)
				{
					BarRSI datamodel = null;
					if (mDataModels.TryGetValue(m.MarketID, out datamodel) && datamodel.Data.Count > 0)
					{
						DataField f = datamodel.DataDefinition["RSI"];
						// Only the newest bar is shown, one bar per market labelled with its
						// description.
						var raw = f.GetFieldValue(datamodel.Data[datamodel.Data.Count - 1]);
						var val = raw == null ? 0 : (double)raw;
						data.Add(val, m.Description);
					}
					else
					{
						// A market without a model or bars still gets a zero bar, so the category
						// count always equals the market count.
						data.Add(0, m.Description);
					}
				}
				// The value scale is locked after the bars are filled.
				this.Chart.ValueScaleRangeLocked = true;
			}
			else if (Panel.ComparisonType == ComparisonType.HistBars || Panel.ComparisonType == ComparisonType.HistLine)
			{
				//HistoryDepth is # of bars.
				var depth = Panel.GlobalChartOptions.HistoryDepth;
				// Every market series is indexed by the same time list, so all series have one
				// point per interval.
				var times = this.GetHistoryTimeIntervals();
				foreach (IMarket m in Markets)
				{
					DataSeries data = new DataSeries(m.Description);
					chartdata.Add(data);
					BarRSI datamodel = null;
					if (mDataModels.TryGetValue(m.MarketID, out datamodel))
					{
						DataField f = datamodel.DataDefinition["RSI"];
						for (int i = 0; i < times.Count; i++)
						{
							var val = f.GetFieldValue(datamodel.Data[times[i]]);
							// A missing RSI value is plotted as zero, not as an empty point.
							var value = val == null ? 0 : (double)val;
							data.Add(value, Panel.Args.FormatTime(times[i], DataLoadArgs.IntervalFormatType.Long));
						}
					}
					else
					{
						for (int i = 0; i < times.Count; i++)
						{
							// Empty points keep this series aligned with the shared time axis.
							data.Add(DataPoint.Empty);
						}
					}
				}
			}
		}

		/// <summary>
		/// Return the number of min historical intervals to load.
		/// </summary>
		public override int GetMinHistoricalIntervals()
		{
			switch (Panel.ComparisonType)
			{
				// Current mode needs only the look-back bars; historic modes also need
				// HistoryDepth more, e.g. 14 + 20 = 34 intervals.
				case ComparisonType.Current: return mRSIPeriods;
				case ComparisonType.HistBars: return mRSIPeriods + Panel.GlobalChartOptions.HistoryDepth;
				case ComparisonType.HistLine: return mRSIPeriods + Panel.GlobalChartOptions.HistoryDepth;
				default: return 0;
			}
		}

		/// <summary>
		/// Called to format a value.
		/// </summary>
		/// <param name="value">The value to format.</param>
		/// <returns>The formatted value.</returns>
		public override string GetFormattedValue(double value)
		{
			return string.Format("{0:N2}", value);
		}
	}
}
