/*
 * Provides the base for comparison studies that chart one indicator across several markets, plus
 * MFIComparison, which compares the Money Flow Index. Static helpers find subclasses by reflection
 * over the executing assembly and read their ComparisonAttribute into ComparisonDef objects. They
 * cache the filtered, sorted list and create instances by ID through Activator with a (ChartPanel,
 * ChartPlot) constructor. An instance is driven through InitChart, which applies shared chart
 * options and then the subclass's OnInitChart. ReComputeData or UpdateData then rebuild the plot's
 * DataModel from per-market bar data, and GetHistoryTimeIntervals supplies the newest-first time
 * points shared by the historical views.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ComparativeChart.Chart.Data;
using System.Reflection;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Grid.Configuration;
using DataPoint = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataPoint;
using DataSeries = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataSeries;

namespace DALLEDEX.T4Chart.ComparativeChart.Studies {
   // Abstract base class for comparisons.
   internal abstract class Comparison
   {
      /// <summary>
      /// Built from the executing assembly and cached for the process; rebuilt when a call passes a
      /// different histdataavail than the one the cache was built for.
      /// </summary>
      private static List<ComparisonDef> mComparisons;
      /// <summary>
      /// Records which histdataavail value mComparisons was built for, so a call with the other
      /// value rebuilds the list.
      /// </summary>
      private static bool mComparisonsHistDataAvail;

      /// <summary>
      /// New for each instance; exposed as Id and used as the IConfigurable ObjectId, so two
      /// instances of the same comparison type can be told apart.
      /// </summary>
      private Guid mId;
      private ChartPanel mPanel;
      private ChartPlot mChart;

      protected Comparison(ChartPanel panel, ChartPlot chart)
      {
         mId = Guid.NewGuid();
         mPanel = panel;
         mChart = chart;
      }

      public string Id
      {
         get { return mId.ToString(); }
      }

      /// <summary>
      /// Retrieve this comparison definition.
      /// </summary>
      public ComparisonDef Definition
      {
         get
         {
            // Only a found, enabled definition is cached. When the attribute is missing, repeated
            // or disabled, this returns null and repeats the reflection on the next call.
            if (mDefinition != null)
               return mDefinition;

            Type t = GetType();
            // With inherit set to false, only an attribute declared on the concrete type counts,
            // not one on a base class.
            object[] attrbs = t.GetCustomAttributes(typeof(ComparisonAttribute), false);
            if (attrbs.Length == 1)
            {
               ComparisonAttribute attrb = attrbs[0] as ComparisonAttribute;
               if (attrb.Enabled)
               {
                  mDefinition = new ComparisonDef(attrb, t.FullName, t.Assembly.GetName().Name);

               }
            }
            return mDefinition;
         }
      }
      private ComparisonDef mDefinition = null;

      protected ChartPanel Panel
      { get { return mPanel; } }

      protected IList<IMarket> Markets
      { get { return Panel.Markets; } }

      protected ChartPlot Chart
      { get { return mChart; } }

      /// <summary>
      /// Get list of currently available comparison studies.
      /// </summary>
      public static ICollection<ComparisonDef> GetAvailableComparisons(bool histdataavail)
      {
         // The cached contents are reused only for the same histdataavail they were built for.
         if (mComparisons != null && mComparisonsHistDataAvail == histdataavail)
            return mComparisons;

         List<ComparisonDef> comparisons = new List<ComparisonDef>();
         try
         {
            // load the comparisons
            Assembly a = Assembly.GetExecutingAssembly();
            foreach (Type t in a.GetTypes())
            {
               // IsSubclassOf leaves out Comparison itself and includes indirect subclasses; only
               // types carrying exactly one ComparisonAttribute are listed.
               if (t.IsSubclassOf(typeof(Comparison)))
               {
                  object[] attrbs = t.GetCustomAttributes(typeof(ComparisonAttribute), false);
                  if (attrbs.Length == 1)
                  {
                     ComparisonAttribute attrb = attrbs[0] as ComparisonAttribute;
                     // Disabled comparisons are always dropped, and those that need historical
                     // data are kept only when histdataavail is true; MFI needs it, so a call with
                     // false leaves it out.
                     if (attrb.Enabled && (histdataavail || !attrb.RequiresHistoricalData))
                     {
                        ComparisonDef def = new ComparisonDef(attrb, t.FullName, t.Assembly.GetName().Name);
                        comparisons.Add(def);                        
                     }
                  }
               }
            }

            // Sorts ascending by SortIndex; List.Sort is not stable, so entries with equal
            // SortIndex have no fixed order.
            comparisons.Sort(delegate(ComparisonDef c1, ComparisonDef c2) { return c1.SortIndex.CompareTo(c2.SortIndex); });
         }
         catch (Exception ex)
         {
            // On failure, the entries gathered so far are still cached below and returned,
            // unsorted.
            Tracing.ErrorTrace("Comparison.GetAvailableComparisons(), Error: {0}", ex);
         }

         mComparisonsHistDataAvail = histdataavail;
         mComparisons = comparisons;
         return comparisons;
      }

      public static ComparisonDef GetComparisonDef(string id, bool histdataavail)
      {
         // Searches only the available comparisons, so an ID that is disabled or filtered out for
         // this histdataavail yields null.
         ICollection<ComparisonDef> comparisons = GetAvailableComparisons(histdataavail);

         foreach (ComparisonDef c in comparisons)
            if (c.ID == id)
               return c;

         return null;
      }

      /// <summary>
      /// Create instance of a Comparison.
      /// </summary>
      public static Comparison CreateComparison(ComparisonDef def, ChartPanel panel, ChartPlot chart)
      {
         Comparison comp = null;

         // find the comparison type
         Dictionary<string, Type> comparisons = new Dictionary<string, Type>();
         Assembly a = Assembly.GetExecutingAssembly();
         // Unlike GetAvailableComparisons, this scan ignores Enabled and RequiresHistoricalData
         // and runs on every call. Dictionary.Add throws if two subclasses share a ComparisonID.
         foreach (Type t in a.GetTypes())
         {
            if (t.IsSubclassOf(typeof(Comparison)))
            {
               object[] attrbs = t.GetCustomAttributes(typeof(ComparisonAttribute), false);
               if (attrbs.Length == 1)
               {
                  ComparisonAttribute attrb = attrbs[0] as ComparisonAttribute;
                  comparisons.Add(attrb.ComparisonID, t);
               }
            }
         }
         if (comparisons.ContainsKey(def.ID))
         {
            Type t = comparisons[def.ID];
            // Needs a public constructor taking (ChartPanel, ChartPlot), as MFIComparison has; an
            // unknown ID returns null.
            comp = System.Activator.CreateInstance(t, panel, chart) as Comparison;
         }
         return comp;
      }

      /// <summary>
      /// Create a Comparison Definition based on the specified type.
      /// </summary>
      /// <param name="t"></param>
      public static ComparisonDef GetDefinition(Type t)
      {
         ComparisonDef def = null;
         // Does not check Enabled, and returns null unless the type has exactly one attribute.
         object[] attrbs = t.GetCustomAttributes(typeof(ComparisonAttribute), false);
         if (attrbs.Length == 1)
         {
            ComparisonAttribute attrb = attrbs[0] as ComparisonAttribute;
            def = new ComparisonDef(attrb, t.FullName, t.Assembly.GetName().Name);
         }

         return def;
      }

      /// <summary>
      /// Get the minimum number of historical intervals required to compute this comparison.
      /// </summary>
      public abstract int GetMinHistoricalIntervals();

      /// <summary>
      /// Raised when control is being setup.
      /// </summary>
      protected abstract void OnInitChart();

      public void InitChart()
      {
         // base properties
         ChartOptions opts = mChart.ChartOptions;
         // Base options are set first and OnInitChart runs last, so a subclass can override
         // anything set here. Only HistLine turns on tight scaling and selective quality; the
         // other two types clear ScaleTight. A ComparisonType not listed here leaves these options
         // unchanged.
         switch (mPanel.ComparisonType)
         {
            case ComparisonType.Current:
               opts.ChartType = ComparisonPlotType.ColumnChart;
               opts.ChartViewtype = ComparisonChartViewType.View2D;
               opts.ValueAxis.ScaleOptions.BehaviorOptions &= ~ValueScaleOptions.ScaleBehavior.ScaleTight;
               opts.QualityMode = QualityMode.Standard;
               break;
            case ComparisonType.HistBars:
               opts.ChartType = ComparisonPlotType.ColumnChart;
               opts.ChartViewtype = ComparisonChartViewType.View3DComparative;
               opts.ValueAxis.ScaleOptions.BehaviorOptions &= ~ValueScaleOptions.ScaleBehavior.ScaleTight;
               opts.QualityMode = QualityMode.Standard;
               break;
            case ComparisonType.HistLine:
               opts.ChartType = ComparisonPlotType.LineChart;
               opts.ChartViewtype = ComparisonChartViewType.View2D;
               opts.ValueAxis.ScaleOptions.BehaviorOptions |= ValueScaleOptions.ScaleBehavior.ScaleTight;
               opts.QualityMode = QualityMode.Selective;
               break;
         }

         opts.SeriesPlotType = ComparisonSeriesPlotType.Regular;
         opts.InternalMargin = 25;
         opts.InternalMargin = 4;
         opts.InternalSpacing = 4;

         // Symmetric scaling is added for every comparison type.
         opts.ValueAxis.ScaleOptions.BehaviorOptions |= ValueScaleOptions.ScaleBehavior.ScaleSymmetric;
         opts.ValueAxis.MajorTickPosition = ValueAxisOptions.TickPosition.Outside;
         opts.ValueAxis.MajorTickSize = 8;
         opts.ValueAxis.MinorTickPosition = ValueAxisOptions.TickPosition.None;
         opts.ValueAxis.ShowLabels = true;
         opts.ValueAxis.LabelFormatSpec = "{0:N2}";

         opts.BarChartOptions.BarOverlap = 0;
         opts.BarChartOptions.CategorySpacing = 50;

         OnInitChart();        
      }

      /// <summary>
      /// Raised when the data for this study should be recomputed from scratch.
      /// </summary>
      protected abstract void OnReComputeData();

      /// <summary>
      /// Public entry point; the subclass decides how a full recompute differs from an update.
      /// </summary>
      public void ReComputeData()
      {
         OnReComputeData();
      }

      /// <summary>
      /// Raised when the data for this study should be updated.
      /// </summary>
      protected abstract void OnUpdateData();
      
      public void UpdateData()
      {
         OnUpdateData();
      }

      protected List<DateTime> GetHistoryTimeIntervals()
      {
         // With no markets there is no reference for the current interval, so the result is empty.
         if (Markets == null || Markets.Count == 0)
            return new List<DateTime>();

         int depth = Panel.GlobalChartOptions.HistoryDepth;

         // Keyed by time, the dictionary acts as a set and merges times that several markets
         // share.
         Dictionary<DateTime, DateTime> datetimes = new Dictionary<DateTime, DateTime>();
         // The first market's current interval is always included, so with markets present and
         // depth at least 1 the result is never empty.
         DateTime last = Panel.Args.RoundDownToInterval(Markets[0].GetCurrentTradeDate(), Markets[0].RemoteTime());
         datetimes[last] = last;

         if (!Panel.GlobalChartOptions.IncrementalHistoryPeriods)
         {               
            // find all of the trade dates available for all markets
            foreach (IMarket m in Markets)
            {
               BarDataSeries data = Panel.GetBarData(m);
               if (data != null)
               {
                  // Takes up to depth of each market's newest bars and stops early on a shorter
                  // series. With depth 3, market A bars on days 10 to 12, market B bars on days 11
                  // to 13 and a current interval of day 13, the set is {10, 11, 12, 13} and the
                  // result is 13, 12, 11.
                  for (int n = 0; n < depth && data.Count-1-n >= 0; ++n)
                  {
                     // Indexes from the end, so n = 0 is the newest bar; null points are skipped.
                     IBarDataPoint point = data[data.Count-1-n];
                     if (point != null)
                        datetimes[point.Time] = point.Time;
                  }
               }
            }
         }
         else if (Panel.BarInterval.Interval == ChartInterval.Day)
         {
            // find the trade date for the specified historical depth for each market
            foreach (IMarket m in Markets)
            {
               DateTime dt = m.GetCurrentTradeDate();
               for (int n = 0; n < depth; ++n)
               {
                  // Steps back until GetTradeDate maps dt to itself, so only such dates are
                  // collected, depth of them per market.
                  while (dt != m.GetTradeDate(dt))
                     dt = Panel.Args.GetPreviousIntervalTime(dt.Date, dt);

                  datetimes[dt] = dt;
                  dt = Panel.Args.GetPreviousIntervalTime(dt.Date, dt);
               }
            }
         }
         else
         {
            // Starts one interval before last, so depth steps plus last give depth + 1 candidates;
            // trimming keeps last and the depth - 1 times before it.
            DateTime dt = Panel.Args.GetPreviousIntervalTime(last.Date, last);
            for (int n = 0; n < depth; ++n)
            {
               datetimes[dt] = dt;
               dt = Panel.Args.GetPreviousIntervalTime(dt.Date, dt);   
            }
         }

         List<DateTime> dts = new List<DateTime>(datetimes.Values);
         // Negated comparison sorts newest first.
         dts.Sort(delegate(DateTime dt1, DateTime dt2) { return -1 * dt1.CompareTo(dt2);});

         List<DateTime> rval = new List<DateTime>();
         // Trims the merged set to depth entries, so markets with different calendars cannot
         // lengthen the result.
         for (int n = 0; n < depth && n < dts.Count; ++n)
            rval.Add(dts[n]);

         return rval;
      }

      public virtual DataPoint GetHighlightValue(int seridx, int catidx)
      {
         DataPoint rval = null;

         DataModel dm = Chart.DataModel;
         // A missing data model or an out-of-range series or category index returns null instead
         // of throwing.
         if (dm != null && seridx >= 0 && seridx<dm.SeriesCount)
         {
            DataSeries ds = dm[seridx];
            if (ds != null && catidx >= 0 && catidx < ds.Count)
               rval = ds[catidx];
         }

         return rval;
      }

      /// <summary>
      /// Plain default formatting; MFI overrides it with two decimals.
      /// </summary>
      public virtual string GetFormattedValue(double value)
      { return string.Format("{0}", value); }

   }

   // Money Flow Index comparison
   [ComparisonAttribute("MFI", 50, "Money Flow Index (MFI)", "Compares the Money Flow Index (MFI) of multiple markets.", true)]
   [ConfigurableAttribute("MFI", "Money Flow Index (MFI).")]
   internal class MFIComparison : Comparison, IConfigurable
   {
      public MFIComparison(ChartPanel panel, ChartPlot chart) : base(panel, chart)
      {}

      [PropertyConfigAttribute("Periods", "The number of periods to compute the money flow index over.", 0, MinValue = 1d, MaxValue = 500d)]
      [System.ComponentModel.DefaultValue(14)]
      public int Periods
      {
         get { return mMFIPeriods; }
         set 
         {
            // Recomputes only on an actual change, so assigning the same value keeps the cached
            // computations.
            bool reset = (mMFIPeriods != value);
            mMFIPeriods = value;
            if (reset)
               ReComputeData(); 
         }
      }
      private int mMFIPeriods = 14;

      /// <summary>
      /// Per-market MFI computations keyed by MarketID and kept between updates, so known markets
      /// are only updated. OnReComputeData clears them so all are rebuilt with the current Periods.
      /// </summary>
      private Dictionary<string, DALLEDEX.T4Chart.Studies.Computations.BarMFI> mDataModels = new Dictionary<string, DALLEDEX.T4Chart.Studies.Computations.BarMFI>();

      protected override void OnInitChart()
      {
         // Add the plot
         ChartOptions opts = Chart.ChartOptions;
         // The scale is unlocked here; the Current view locks it again after filling its series.
         opts.ValueAxis.ScaleOptions.BehaviorOptions |= ValueScaleOptions.ScaleBehavior.ScaleSymmetric;
         opts.ValueAxis.LabelFormatSpec = "{0:N2}";

         // unlock scales to allow scroll
         Chart.ValueScaleRangeLocked = false;
      }

      protected override void OnReComputeData()
      {
         // Dropping every cached computation makes OnUpdateData create and fully compute one per
         // market, which is how a Periods change takes effect.
         mDataModels.Clear();
         OnUpdateData();
      }

      protected override void OnUpdateData()
      {
         ChartPlot plot = Chart;
         DataModel dm = plot.DataModel;
         dm.Clear();

         if (Markets == null || Markets.Count == 0)
            return;

         // don't compute anything for markets that were removed
         Dictionary<string, string> tocheck = new Dictionary<string, string>();
         // Starts as every cached market; markets still present are removed from it, leaving only
         // those no longer charted to be discarded.
         foreach (string key in mDataModels.Keys)
            tocheck[key] = key;
         
         // note: compute the data model based on all available data for each market, not limited by valid data.
         //       we do this in order to keep the watermark data for plot spacing on both sides of the plot.
         foreach (IMarket m in Markets)
         {
            // A new market gets a BarMFI built with the current Periods and fully computed; a
            // known market is only updated.
            if (!mDataModels.ContainsKey(m.MarketID))
            {
               BarDataSeries bdm = Panel.GetBarData(m);
               DALLEDEX.T4Chart.Studies.Computations.BarMFI mfi = new DALLEDEX.T4Chart.Studies.Computations.BarMFI(bdm, mMFIPeriods);
               mDataModels[m.MarketID] = mfi;
               mfi.ReCompute();
            }
            else
            {
               DALLEDEX.T4Chart.Studies.Computations.BarMFI mfi = mDataModels[m.MarketID];
               mfi.Update();
            }

            if (tocheck.ContainsKey(m.MarketID))
               tocheck.Remove(m.MarketID);
         }
         foreach (string key in tocheck.Keys)
         {
            if (mDataModels.ContainsKey(key))
               mDataModels.Remove(key);
         }

         // Add the series.
         if (Panel.ComparisonType == ComparisonType.Current)
         {
            // only one series, create only one series and clear it to avoid flicker.
            DataSeries series = null;
            if (dm.SeriesCount != 1 || dm.Series[0].SeriesName != "Money Flow Index (MFI)")
            {
               dm.Clear();
               series = new DataSeries("Money Flow Index (MFI)");
               dm.Add(series);
            }
            else
               series = dm.Series[0];
            // The series is emptied and refilled with one point per market, in Markets order.
            series.Clear();

            foreach (IMarket m in Markets)
            {
               DALLEDEX.T4Chart.Studies.Computations.BarMFI mfi = null;
               // Uses each market's latest MFI value, and a market with no computed data shows 0.
               // Markets A and B with last values 62.5 and 40.1 give two bars labelled with their
               // descriptions.
               if (mDataModels.TryGetValue(m.MarketID, out mfi) && mfi.Data.Count > 0)
               {
                  DataField marketfield = mfi.DataDefinition["MFI"];
                  double value = (double)marketfield.GetFieldValue(mfi.Data[mfi.Data.Count - 1]);
                  series.Add(value, m.Description);
               }
               else
                  series.Add(0, m.Description);
            }

            // Locks the value scale for the single-snapshot view; OnInitChart unlocks it.
            Chart.ValueScaleRangeLocked = true;
         }
         else if (Panel.ComparisonType == ComparisonType.HistBars || Panel.ComparisonType == ComparisonType.HistLine)
         {
            int depth = Panel.GlobalChartOptions.HistoryDepth;                 
            // Builds one series per market with one point per shared history time, newest first,
            // each labelled in the long interval format.
            List<DateTime> dts = GetHistoryTimeIntervals();

            // create a series and data points for each market.
            foreach (IMarket m in Markets)
            {
               DataSeries series = new DataSeries(m.Description);
               dm.Add(series);

               DALLEDEX.T4Chart.Studies.Computations.BarMFI mfi = null;
               if (mDataModels.TryGetValue(m.MarketID, out mfi))
               {
                  DataField marketfield = mfi.DataDefinition["MFI"];
                  for (int n = 0; n < dts.Count; ++n)
                  {
                     // Looks up the MFI bar at that time; a null field value becomes 0, so every
                     // series has the same number of points.
                     object value = marketfield.GetFieldValue(mfi.Data[dts[n]]);
                     double dval = (value != null) ? (double)value : 0;
                     series.Add(dval, Panel.Args.FormatTime(dts[n], DataLoadArgs.IntervalFormatType.Long));
                  }
               }
               else
               {
                  for (int n = 0; n < dts.Count; ++n)
                     series.Add(DataPoint.Empty);
               }
            }
         }
      }

      public override int GetMinHistoricalIntervals()
      {
         // Current needs Periods bars, and the historical views need Periods plus HistoryDepth;
         // with Periods 14 and HistoryDepth 10 that is 24. Any other type gives 0.
         switch (Panel.ComparisonType)
         {
            case ComparisonType.Current:
               return mMFIPeriods;
            case ComparisonType.HistBars:
               return mMFIPeriods + Panel.GlobalChartOptions.HistoryDepth;
            case ComparisonType.HistLine:
               return mMFIPeriods + Panel.GlobalChartOptions.HistoryDepth;
         }

         return 0;
      }

      public override string GetFormattedValue(double value)
      { return string.Format("{0:N2}", value); }

      #region IConfigurable Members   
      public string ObjectName
      { get { return "MFI"; } }

      /// <summary>
      /// The Guid string for this instance, from the base class.
      /// </summary>
      public string ObjectId
      { get { return Id; } }

      public string Category
      { get { return Panel.Category; } }

      /// <summary>
      /// No property is hidden, and IsEnabled below reports every property as editable.
      /// </summary>
      public bool FilterProperty(string propertyname)
      {
         return false;
      }

      public bool IsEnabled(string propertyname)
      {
         return true;
      }
      #endregion      
   }
}
