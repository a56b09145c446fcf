/*
 * Maps bar times to horizontal pixel positions for a trading chart's time axis, and draws that
 * axis. SetToBarDataSeries rebuilds a descending tree of scale time points from the loaded bar
 * series, following the chosen break method. GetTimeIndex and GetIndexTime convert between times
 * and fractional indices into that tree. The position methods turn index differences into pixels
 * using the interval size, the right edge of the plot range and a scroll offset measured from an
 * anchor scroll time. CommitScroll re-anchors after scrolling, zooming or resizing and raises
 * ScaleExpanded. The Scroller mouse handler drives drag scrolling and drag zooming through the
 * internal members.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Chart.Scales
{
  /// <summary>
  /// Time axis that can be configured by the user. One instance belongs to one TradeChart and keeps
  /// its own time point set, scroll anchor and zoom level.
  /// </summary>
  [ConfigurableAttribute("Time Scale", "Chart time scale.")]
  internal sealed class TimeScale : IConfigurable
  {
    /// <summary>
    /// Per-instance identity, reported through ObjectId.
    /// </summary>
    private Guid mId;
    
    /// <summary>
    /// Owning chart; supplies fonts, theme and metrics.
    /// </summary>
    private TradeChart mChart;
    /// <summary>
    /// Anchor time for all position math: its x position is PlotRange.End minus mScrollOffset.
    /// </summary>
    private DateTime mScrollTime;
    /// <summary>
    /// Performance counters taken from the chart; updates and paints are timed only when Tracking
    /// is set.
    /// </summary>
    private ChartPerformanceMetrics Metrics { get; }

    //------------------------------------------------------------------------

    #region Constructors

    private ComponentTrace mTrace = new ComponentTrace(ComponentTrace.TraceLevel.Information);
    /// <summary>
    /// True while a drag scroll is in progress; CommitScroll does nothing while it is set, so the
    /// anchor is not moved under the user's drag.
    /// </summary>
    private bool mScrolling = false;


    /// <summary>
    /// Scale time points, newest first: index 0 is the newest time and GetLastItem is the oldest.
    /// Each index step is one interval on screen, so gaps between stored times take no space.
    /// </summary>
    private TreeSet<DateTime> mTimePoints = new TreeSet<DateTime>(SortDirection.Descending);
    /// <summary>
    /// Horizontal pixel span of the plot area; End is the right edge that positions are measured
    /// from.
    /// </summary>
    private Range<float> mPlotRange = new Range<float>();
    /// <summary>
    /// Pixels between the right edge and the anchor time; larger values move the content left.
    /// </summary>
    private float mScrollOffset = 0f;
    /// <summary>
    /// Percent of the plot width that ScrollTo leaves right of the anchor time.
    /// </summary>
    private int mDefaultScaleMargin = 10;
    /// <summary>
    /// Current right margin in percent; SetScrollOffset derives it from the offset.
    /// </summary>
    private int mScaleMargin = 10;
    /// <summary>
    /// Extra pixels that ScrollTo adds to the right margin.
    /// </summary>
    private float mExtraMargin = 0;

    /// <summary>
    /// False until the first series load has scrolled to the last bar; every Reset overload clears
    /// it again.
    /// </summary>
    private bool mScaleDataInitialized = false;

    
    /// <summary>
    /// Pixel width of one interval (zoom level), kept between 2 and 100 by the setter.
    /// </summary>
    private float mIntervalSize = 5f;

    //
    // The range of data for which data points exist; can include data points that fall into market-closure times.
    private TimeRange mDataTimeRange = new TimeRange();
    private DateRange mScaleDateRange = new DateRange();

    private TimeScaleBreakMethod mBreakMethod = TimeScaleBreakMethod.OpenMarket;
    private bool mDisplayScaleBreaks = false;

    /// <summary>
    /// X positions of the labelled ticks from the latest paint.
    /// </summary>
    private float[] mIntervalPositions = new float[0];
    private float[] mScaleBreakPositions = new float[0];

    /// <summary>
    /// Bar interval and session settings; used for rounding, stepping and counting intervals.
    /// </summary>
    private DataLoadArgs mArgs = DataLoadArgs.Bar15Minute;
    /// <summary>
    /// Average spacing of the scale points, computed on a reset in the break-all-gaps path;
    /// TimeSpan.MinValue until then.
    /// </summary>
    private TimeSpan mAvgInterval = TimeSpan.MinValue;

    /// <summary>
    /// Newest data time seen by the last series load; DateTime.MaxValue after SetDefaultScale.
    /// </summary>
    private DateTime mLastBarTime = DateTime.MinValue;

//------------------------------------------------------------------------
#endregion


    #region Public Members

    public TimeScale(TradeChart chart)
    {
      // Fields with initializers are already set when this body runs, so SetDefaultScale can seed
      // mTimePoints. mChart must be set before Metrics is read from it.
      mId = Guid.NewGuid();
      mChart = chart;
      Metrics = mChart.Metrics;
      SetDefaultScale();
    }
//------------------------------------------------------------------------

    [PropertyConfig("Default Scale Margin", "How much space (in %) to leave between the current bar and the right edge of the chart.", MinValue=0, MaxValue=50)]
    [DefaultValue(10)]
    public int DefaultScaleMargin
    {
      // Used only by ScrollTo and ResetDefaultMargin; changing it does not move the current view.
      get { return mDefaultScaleMargin; }
      set { mDefaultScaleMargin = value; }
    }
//------------------------------------------------------------------------

    [PropertyConfig("Scale Margin", "The right margin of the scale in percent of the width of the scale.", MinValue = 0, MaxValue = 100)]
    [UserLevel(ConfigUserLevel.Developer)]
    [DefaultValue(10)]
    public int ScaleMargin
    {
      // Changing this property directly does not move the view; it is overwritten by
      // SetScrollOffset.
      get { return mScaleMargin; }
      set { mScaleMargin = value; }
    }
//------------------------------------------------------------------------

    [PropertyConfig("Interval Size", "How far apart bars are from each other.", MinValue=2, MaxValue = 100)]
    [UserLevel(ConfigUserLevel.Developer)]
    [DefaultValue(5f)]
    public float IntervalSize
    {
      get { return mIntervalSize; }
      set
      {
        // Clamps the value into the range 2 to 100, so 1.5 becomes 2 and 140 becomes 100. Both
        // branches below store the clamped value.
        float lzoominterval = (float)Math.Min(100.0, Math.Max(2.0, value));

        if (lzoominterval < mIntervalSize)
        {
          mIntervalSize = lzoominterval;
        }
        else
        {
          mIntervalSize = lzoominterval;
        }
      }
    }
//------------------------------------------------------------------------

    [PropertyConfig("Break Method", "The method to use to trim non-trading periods from the time scale.")]
    [UserLevel(ConfigUserLevel.Developer)]
    [DefaultValue(TimeScaleBreakMethod.OpenMarket)]
    public TimeScaleBreakMethod BreakMethod
    {
      get
      {
        // Returns the stored method. Setting a new method changes how SetToBarDataSeries builds
        // the time points.
        return mBreakMethod;
      }
      set
      {
        // Only a real change resets the scale: SetDefaultScale drops all time points and
        // re-anchors at the current time, and then ScaleChanged is raised.
        if (mBreakMethod != value)
        {
          mBreakMethod = value;
          SetDefaultScale();
          OnScaleChanged();
        }
      }
    }
//------------------------------------------------------------------------

    [PropertyConfig("Display Breaks", "Whether scale breaks should be shown or hidden.")]
    [UserLevel(ConfigUserLevel.Developer)]
    [DefaultValue(false)]
    public bool DisplayBreaks
    {
      get { return mDisplayScaleBreaks; }
      // Raises ScaleChanged on every assignment, even when the value is unchanged.
      set { mDisplayScaleBreaks = value; OnScaleChanged(); }
    }
//------------------------------------------------------------------------

    public DataLoadArgs Args
    {
      // The interval settings that Reset(DataLoadArgs) last installed.
      get { return mArgs; }
    }
//------------------------------------------------------------------------

    public float ScaleHeight
    {
      get
      {
        using (DisposableCollection objs = new DisposableCollection())
        {
          // Builds a temporary font from the chart family and the theme's time scale size and
          // style. It is registered with the collection that the using block disposes.
          Font labelfont = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartTimeScaleFontSize, mChart.ChartProperties.Theme.ChartTimeScaleFontStyle);

          objs.Add(labelfont);

          // Two and a quarter label lines: one line of time labels, one line of date labels and
          // some spacing.
          return labelfont.Height * 2.25f;
        }
      }
    }
//------------------------------------------------------------------------

    public float PlotWidth
    {
      // Width in pixels; zero or negative if the range was never set.
      get { return mPlotRange.End - mPlotRange.Start; }
    }
//------------------------------------------------------------------------

    public Range<float> PlotRange
    {
      get { return mPlotRange; }
      set
      {
        // Only a changed range re-anchors the scroll through CommitScroll, which also raises
        // ScaleExpanded.
        if (!mPlotRange.Equals(value))
        {
          mPlotRange = value;
          CommitScroll();
        }
      }
    }
//------------------------------------------------------------------------

    public float ExtraMargin
    {
      get { return mExtraMargin; }
      set { mExtraMargin = value; }
    }
//------------------------------------------------------------------------

    public int PlotIntervals
    {
      get
      {
        // Number of whole intervals that fit in the plot, never negative; a 1000 pixel plot with 5
        // pixel intervals gives 200.
        return (int)Math.Max(0, (((float)mPlotRange.End - (float)mPlotRange.Start) / mIntervalSize));
      }
    }
//------------------------------------------------------------------------

    public DateTime LastVisibleTime
    {
      get
      {
        // Start of the plot time range, which is the oldest visible time.
        TimeRange ltrange = GetPlotTimeRange();

        // Find the timepoint that is lined up to an interval
        DateTime result = mArgs.RoundDownToInterval(ltrange.StartTime.Date, ltrange.StartTime);
        // Rounds that oldest visible time down to the interval grid, using its own calendar day as
        // the base.
        return result;
      }
    }

//------------------------------------------------------------------------

    public DateTime ScrollPosition { get { return mScrollTime; } }
//------------------------------------------------------------------------

    public DateTime LastBarTime
    {
      // Newest bar time from the last series load, used to keep the view pinned to new data.
      get { return mLastBarTime; }
    }
//------------------------------------------------------------------------

    public void ResetDefaultMargin()
    {
      // Copies the configured default margin back into the current margin. It does not recompute
      // the scroll offset.
      mScaleMargin = mDefaultScaleMargin;
    }
//------------------------------------------------------------------------

    public DateTime GetEarliestScaleDate()
    {
      // Descending order puts the oldest stored time at the end of the tree.
      return mTimePoints.GetLastItem();
    }

//------------------------------------------------------------------------

    public void ScrollTo(DateTime scrolldt)
    {
      // Public scroll always commits, so the anchor is immediately re-based on the right edge.
      ScrollTo(scrolldt, true);
    }
//------------------------------------------------------------------------

    private void ScrollTo(DateTime scrolldt, bool commit)
    {
      // Places scrolldt so that the configured default margin is left between it and the right
      // edge.
      mScrollTime = scrolldt;
      // With a 1000 pixel plot, no extra margin, 5 pixel intervals and a 10% margin, the offset is
      // 995 * 0.1 + 5 = 104.5 pixels left of the right edge.
      mScrollOffset = ((mPlotRange.End - mPlotRange.Start - mExtraMargin - mIntervalSize) * mDefaultScaleMargin / 100f) + mIntervalSize + mExtraMargin;

      if (commit)
      {
        // SetToBarDataSeries passes false and commits once at its end instead.
        CommitScroll();
      }
    }
//------------------------------------------------------------------------

    public float[] GetIntervalPositions()
    {
      // Returns the array itself as filled by the latest Paint or Paint2 call.
      return mIntervalPositions;
    }
//------------------------------------------------------------------------

    public float[] GetScaleBreakPositions()
    {
      return mScaleBreakPositions;
    }
//------------------------------------------------------------------------

    public void Reset()
    {
      // Clearing the flag makes the next series load scroll to its last bar again. The scale is
      // re-seeded at the current time with the existing interval settings.
      mScaleDataInitialized = false;
      SetDefaultScale(HighResolutionDateTime.Now);
    }
//------------------------------------------------------------------------

    public void Reset(DataLoadArgs args)
    {
      mScaleDataInitialized = false;
      // Delegates with the current time; the flag is cleared again by the overload it calls.
      Reset(args, HighResolutionDateTime.Now);
    }
//------------------------------------------------------------------------

    public void Reset(DataLoadArgs args, DateTime currtime)
    {
      mScaleDataInitialized = false;
      // New interval settings must be in place before SetDefaultScale rounds the seed time to
      // them.
      mArgs = args;
      SetDefaultScale(currtime);
    }

//------------------------------------------------------------------------

    public void SetToBarDataSeries(IList<BarDataSeries> series)
    {
      // Lets the generation check decide whether a full rebuild is needed.
      SetToBarDataSeries(series, false);
    }
//------------------------------------------------------------------------

    public event EventHandler ScaleChanged;
//------------------------------------------------------------------------
    public event EventHandler ConfigChanged;
    //----------------------------------------------------------------------

    private List<String> mSeriesGenerationIDs = new List<string>();
    /// <summary>
    /// Rebuilds the time points from the loaded series. Depending on the break method, gaps are
    /// removed, the scale is left continuous, or only open market intervals are kept. It then keeps
    /// the newest bar in view if it was visible before, and re-anchors without raising
    /// ScaleExpanded. Errors are traced and swallowed, and the metrics timer is stopped on every
    /// exit.
    /// </summary>
    public void SetToBarDataSeries(IList<BarDataSeries> series, bool reset)
    {
      if (Metrics.Tracking)
      {
        Metrics.TimeScaleUpdateCount.Increment();
        Metrics.TimeScaleUpdateTimer.Start();
      }

      // A full rebuild is forced when the series list differs from the previous call. This is when
      // the count differs, or when any series at the same position has a different GenerationID.
      if (reset == false)
      {
        if (series.Count != mSeriesGenerationIDs.Count)
        {
          reset = true;
          mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), Forcing scale reset do to new data series set.");
        }
        else
        {
          for (int i = 0; i < series.Count; i++)
          {
            if(series[i].GenerationID != mSeriesGenerationIDs[i])
            {
              reset = true; 
              mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), Forcing scale reset due to non-mathcing data series generation id's.");
              break;
            }
          }
        }
      }

      // Records the IDs of this call so the next call can compare against them.
      mSeriesGenerationIDs.Clear();
      for(int i = 0; i < series.Count; i++)
      {
        mSeriesGenerationIDs.Add(series[i].GenerationID);
      }
      
      //------------------------------------------------------------------------

      if ((series == null) || (series.Count == 0))
      {
        if (Metrics.Tracking)
        {
          Metrics.TimeScaleUpdateTimer.Stop();
        }

        return;
      }
      
      // The combined data range is the union of every series' own time range. An empty union
      // leaves the time points untouched.
      mDataTimeRange = TimeRange.Empty;

      foreach (BarDataSeries s in series)
      {
        mDataTimeRange = mDataTimeRange.Expanded(s.SeriesTimeRange);
      }
      
      if (mDataTimeRange.IsEmpty)
      {
        if (Metrics.Tracking)
        {
          Metrics.TimeScaleUpdateTimer.Stop();
        }

        return; 
      }
      //------------------------------------------------------------------------


      try
      {
        //
        // Detect whether the scale should be auto-scrolled to the last bar
        bool lscrolltolastbar = false;

        // Checked against the old scale, before any points change: if the previous newest bar was
        // visible, the view follows the new data below.
        TimeRange ltr = GetPlotTimeRange();

        if (ltr.Contains(mLastBarTime))
        {
          lscrolltolastbar = true;
        }

        // Break-all-gaps is forced unless three conditions hold: the bars are below one day, the
        // session is all-inclusive, and there is at most one series. It is always forced for
        // intervals that are not time based.
        bool lforcebreakallgaps = !((!(mArgs.BarInterval >= BarInterval.OneDay)) && mArgs.Session.IsAllInclusive && (series.Count <= 1)) ||
                                  (mArgs.BarInterval.IsTimeBased == false);

        DateTime ltimebasetimepoint = DateTime.MaxValue;
        
        foreach (BarDataSeries ser in series)
        {
          //
          // Make sure that series with no data are treated correctly as breaking all gaps
          if ((ser.IsEmpty == false) && (ser.HasModes == false))
          {
            // A series that has points but no mode data also forces break-all-gaps.
            mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), force breaking all gap due to lack of mode data. ser.IsEmpty: {0}, ser.HasMode: {1}", ser.IsEmpty, ser.HasModes);
            lforcebreakallgaps = true;
          }

          //
          // Find the first valid (non time-based) time point from the data points
          if (mArgs.BarInterval.IsTimeBased == false)
          {
            // For intervals that are not time based, collects the earliest "BaseDataPoint" time
            // over all series. It stays DateTime.MaxValue when none is found.
            IBarDataPoint lbdp = ser.GetExData("BaseDataPoint") as IBarDataPoint;

            if (lbdp != null)
            {
              ltimebasetimepoint = lbdp.Time < ltimebasetimepoint ? lbdp.Time : ltimebasetimepoint;
            }
          }
        }

        //------------------------------------------------------------------------

        if (lforcebreakallgaps || (mBreakMethod == TimeScaleBreakMethod.BreakAllGaps))
        {
          mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), reset: {0}, break method: {1}, forcebreakallgaps: {2}, baseTime: {3}", reset, mBreakMethod, lforcebreakallgaps, ltimebasetimepoint);
          
          //------------------------------------------------------------------------
          //
          // If it's a complete reset, start from the saved scroll time that is 
          // lined up to the interval
          if (reset)
          {
            // On a full rebuild, the tree is reduced to the current anchor time, which serves as a
            // placeholder until real points are added.
            mTimePoints.Clear();
            mTimePoints.Add(mScrollTime);

            mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), Reset scale.");
          }
          else
          {
            //
            // Clear out only the part of the scale that will actually get repopulated below
            List<DateTime> ltodelete = new List<DateTime>(mTimePoints.GetRange(ltimebasetimepoint, DateTime.MaxValue, RangeType.StartEnd));

            // Without a reset, drops the stored points from the base time onward so that the
            // series can refill them. When no base point was found, the range collapses to
            // DateTime.MaxValue alone.
            foreach (DateTime dt in ltodelete)
            {
              mTimePoints.Remove(dt);
            }
          }
          //------------------------------------------------------------------------


          //
          // If scale is empty, we're still initializing: Calculate the first window
          // and scroll according to the scroll margin
          if ((mTimePoints.Count == 1) | reset)
          {
            // On the first load only, the anchor moves to the last bar of the first series,
            // without committing.
            if ((mScaleDataInitialized == false) && (mTimePoints.Count == 1) && (series[0].Count > 0))
            {
              ScrollTo(series[0][series[0].Count - 1].Time, false);
              mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), Resetting scroll position: {0:MM/dd/yy HH:mm:ss}", series[0][series[0].Count - 1].Time);
              mScaleDataInitialized = true;
            }

            //
            // Need to store off the base timepoint because BreakAllGaps should only display
            // those points that are covered by real data points. So we get rid of the auto-
            // normalized placeholder time points and add in the real data time points
            DateTime lbasetimepoint = DateTime.MinValue;

            // Keeps the newest placeholder so that the tree can be restored if no series supplies
            // a point.
            lbasetimepoint = mTimePoints[0];

            mTimePoints.Clear();

            //
            // Insert all the available time points
            foreach (BarDataSeries s in series)
            {
              // Every data point time of every series becomes a scale point, so only times with
              // real bars take space.
              foreach (IBarDataPoint dp in s)
              {
                mTimePoints.Add(dp.Time);
              }
            }
            //
            // This can happen when the scale is initializing and there is no data loaded
            // that applies to this scale
            if (mTimePoints.Count == 0)
            {
              // Ensures the tree is never empty, because the index and position methods read its
              // first and last items.
              mTimePoints.Add(lbasetimepoint);
            }
          }
          else
          {
            //
            // Go through all loaded series and delete all time points that
            // are newer than the most recent bar

            DateTime last = mTimePoints.GetLastItem();
            // Drops stored points older than the start of the combined data range, working from
            // the oldest end.
            while ((mDataTimeRange.StartTime > last) && (mTimePoints.Count > 0))
            {
              mTimePoints.Remove(last);
              last = mTimePoints.GetLastItem();
            }

            //
            // Go through all loaded series and delete all time points that
            // are older than the oldest bar
            DateTime first = mTimePoints.GetFirstItem();
            // Drops stored points newer than the end of the combined data range, working from the
            // newest end.
            while ((mDataTimeRange.EndTime < first) && (mTimePoints.Count > 0))
            {
              mTimePoints.Remove(first);
              first = mTimePoints.GetFirstItem();
            }

            //
            // Remove all time points that are covered by the newly loaded series
            TimeRange ltprange = new TimeRange(mTimePoints.GetLastItem(), mTimePoints.GetFirstItem());

            // For each series, adds points that lie outside the remaining stored span, which is
            // the oldest to newest item of the tree.
            foreach (BarDataSeries s in series)
            {
              //
              // Add timepoints older than the oldest stored time
              if (mDataTimeRange.StartTime < ltprange.StartTime)
              {
                // Adds series points older than the oldest stored time.
                foreach (IBarDataPoint d in s.PointsBetween(new TimeRange(mDataTimeRange.StartTime, ltprange.StartTime), RangeType.StartEnd))
                {
                  mTimePoints.Add(d.Time);
                }
              }
              //
              // Add timepoints newer than the latest stored time
              if (mDataTimeRange.EndTime > ltprange.EndTime)
              {
                // Adds series points newer than the newest stored time.
                foreach (IBarDataPoint d in s.PointsBetween(new TimeRange(ltprange.EndTime, mDataTimeRange.EndTime), RangeType.StartEnd))
                {
                  mTimePoints.Add(d.Time);
                }
              }
            }
          }

          if (reset == true)
          {
            // Average point spacing is computed only on a full rebuild.
            long tsum = 0;
            int cnt = 0;
            DateTime prevtime = DateTime.MinValue;

            //
            // Caclulate the last intervals: only up to 200, because some series might have only one time point
            for (int idx = mTimePoints.Count - 1; (idx >= 0) && (idx >= (mTimePoints.Count - 200)); idx--)
            {
              // Walks the highest indices, which are the oldest points, up to 200 of them. Each
              // step adds the absolute gap to the previous point; 10:00, 10:15 and 10:30 give a
              // sum of 30 minutes over 2 gaps.
              DateTime time = mTimePoints[idx];

              if (prevtime != DateTime.MinValue)
              {
                tsum += Math.Abs(time.Subtract(prevtime).Ticks);
                cnt++;
              }

              prevtime = time;
            }

            // Divides the sum by the gap count: the example gives 15 minutes. A zero sum, for
            // example from a single point, falls back to one minute.
            if (tsum > 0)
            {
              mAvgInterval = new TimeSpan(tsum / cnt);
            }
            else
            {
              mAvgInterval = new TimeSpan(0, 0, 1, 0, 0);
            }

            // Writes the average into the shared BarInterval, so every holder of these args sees
            // the new value.
            mArgs.BarInterval.AverageInterval = mAvgInterval;

            mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), AvgInterval: {0}", mAvgInterval);
          }
        }
        else if (mBreakMethod == TimeScaleBreakMethod.ContinuousScale)
        {
          //
          // Continuos time display, all time points are shown, even for
          // times of market closure. Troublesome cases will be not 
          // normalized properly. Useful for futures, where there
          // are always data codes, even if there is no trading.

          mScaleDataInitialized = true;

          // Continuous scale leaves the time points as they are; times without data are placed by
          // extrapolating from the stored points.
          mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), reset: {0}, break method: {1}, forcebreakallgaps: {2}", reset, mBreakMethod, lforcebreakallgaps);
        }
        else if (mBreakMethod == TimeScaleBreakMethod.OpenMarket)
        {
          //
          // Only display markets only during market open, removes
          // all closure times. Useful for most equities.

          BarDataSeries ser = series[0];

          //
          // Init synching
          if ((mScaleDataInitialized == false) && (mTimePoints.Count == 1) && (ser.Count > 0))
          {
            // First load only: anchors at the last bar of the first series, which also supplies
            // the market calendar below.
            ScrollTo(ser[ser.Count - 1].Time, false);
            mScaleDataInitialized = true;
          }

          // Rebuilds from scratch, seeded with the data end rounded to the nearest interval. The
          // seed is the only point in the tree when the ranges below are taken.
          mTimePoints.Clear();

          //
          // Add the last open point
          mTimePoints.Add(mArgs.RoundToNearestInterval(ser.Market.GetTradeDate, mDataTimeRange.EndTime));

          //
          // Pick out only the available time points in series
          //
          List<TimeRange> available = new List<TimeRange>();
          // Starts from the first series' closed periods. Each further series narrows the list to
          // the overlaps of its own closed periods with the current list.
          available.AddRange(series[0].GetMarketClosedPeriods());

          mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), reset: {0}, break method: {1}, forcebreakallgaps: {2}", reset, mBreakMethod, lforcebreakallgaps);

          for (int i = 1; i < series.Count; i++)
          {
            List<TimeRange> intersect = new List<TimeRange>();

            foreach (TimeRange seriesavail in series[i].GetMarketClosedPeriods())
            {
              for (int j = 0; j < available.Count; j++)
              {
                // Each pair of periods that overlaps yields one intersection. After the loop, the
                // list holds only the periods that are closed in every series.
                TimeRange r = seriesavail.Intersect(available[j]);
                if (r.IsEmpty == false)
                {
                  intersect.Add(r);
                }
              }
            }

            available = intersect;
          }

          // Lists every interval time that lies inside a closed period, for lookups by time.
          Hashtable availablehash = new Hashtable();
          foreach (TimeRange ava in available)
          {
            //
            // Round up: the sessionClose is a market closure time point,
            // so we have to remove that part
            TimeRange rnd = new TimeRange(mArgs.RoundUpToInterval(ser.Market.GetTradeDate, ava.StartTime), mArgs.RoundDownToInterval(ser.Market.GetTradeDate, ava.EndTime));

            // Closed periods are rounded inward, with the start rounded up and the end rounded
            // down, so that a session boundary does not itself count as closed. Periods that
            // collapse to one instant or to nothing are skipped.
            if (rnd.IsEmpty == false)
            {
              if (rnd.StartTime != rnd.EndTime)
              {
                DateTime ta = rnd.StartTime;
                while (ta <= rnd.EndTime)
                {
                  availablehash[ta] = ta;

                  // Steps one interval at a time through the period, using the first series' trade
                  // date for the calendar.
                  ta = mArgs.GetNextIntervalTime(ser.Market.GetTradeDate, ta);
                }
              }
            }
          }

          //
          // Remove timepoints outside the used range
          DateTime rem = DateTime.MinValue;

          // The seed point, checked at the end.
          if (mTimePoints.Count == 1)
          {
            rem = mTimePoints[0];
          }

          // Both bounds are the seed point, since the tree holds only that point here.
          DateTime proclasttime = mTimePoints.GetLastItem();
          DateTime procfirsttime = mTimePoints.GetFirstItem();

          // The fill covers the first series' own range.
          DateTime desiredfirsttime = ser.SeriesTimeRange.StartTime;
          DateTime desiredlasttime = ser.SeriesTimeRange.EndTime;

          int fillcount = 0;
          //
          // load other data
          if (desiredfirsttime <= proclasttime)
          {
            // The series starts at or before the seed: walks forward from its start, rounded up,
            // to the seed. Each interval is added unless it is in a closed period, but a closed
            // time is added when a bar sits exactly on it.
            DateTime t = mArgs.RoundUpToInterval(ser.Market.GetTradeDate, desiredfirsttime);
            while (t < proclasttime)
            {
              if (availablehash.Contains(t) == false)
              {
                mTimePoints.Add(t);
                fillcount++;
              }
              else
              {
                // A closed time is kept only when the nearest bar's time equals it exactly.
                IBarDataPoint nearest = ser.GetNearestBar(t);
                if ((nearest != null) && (nearest.Time == t))
                {
                  mTimePoints.Add(t);
                  fillcount++;
                }
              }

              t = mArgs.GetNextIntervalTime(ser.Market.GetTradeDate, t);
            }
          }
          else
          {
            // The series starts after the seed: walks forward from the seed to the series end with
            // the same rules.
            DateTime t = proclasttime;
            while (t <= desiredlasttime)
            {
              if (availablehash.Contains(t) == false)
              {
                mTimePoints.Add(t);
                fillcount++;
              }
              else
              {
                IBarDataPoint nearest = ser.GetNearestBar(t);
                if ((nearest != null) && (nearest.Time == t))
                {
                  mTimePoints.Add(t);
                  fillcount++;
                }
              }

              t = mArgs.GetNextIntervalTime(ser.Market.GetTradeDate, t);
            }
          }

          // load historical data
          fillcount = 0;
          // Second pass from the seed to the series end, adding every time that is not closed,
          // without checking for bars.
          if (desiredlasttime >= procfirsttime)
          {
            DateTime t = procfirsttime;
            while (t <= desiredlasttime)
            {
              if (availablehash.Contains(t) == false)
              {
                mTimePoints.Add(t);
                fillcount++;
              }

              t = mArgs.GetNextIntervalTime(ser.Market.GetTradeDate, t);
            }
          }

          // The seed came from rounding, so it is removed unless a bar sits exactly on it.
          if (rem != DateTime.MinValue)
          {
            IBarDataPoint nearest = ser.GetNearestBar(rem);
            if ((nearest != null) && (nearest.Time != rem))
            {
              mTimePoints.Remove(rem);
            }
          }
        }
        //
        // Make sure that the scale is updated for market-closed data points as well
        DateTime realtime = DateTime.MinValue;

        // The newest "BaseDataPoint" over all series marks the newest bar. The end of the combined
        // data range is used when there is none.
        foreach (BarDataSeries s in series)
        {
          IBarDataPoint dp = s.GetExData("BaseDataPoint") as IBarDataPoint;
          if (dp != null)
          {
            realtime = dp.Time > realtime ? dp.Time : realtime;
          }
        }

        if (realtime == DateTime.MinValue)
        {
          realtime = mDataTimeRange.EndTime;
        }

        //
        //  Scroll it to the last bar to keep it in the margin
        if (lscrolltolastbar)
        {
          if (realtime == DateTime.MinValue)
          {
            realtime = mDataTimeRange.EndTime;
          }

          // Old and new positions of the newest bar on the updated scale. If a new bar is one
          // interval newer with 5 pixel intervals, its x is 5 more than the old bar's.
          float op = GetTimePosition(mLastBarTime);
          float np = GetTimePosition(realtime);

          float adjust = (-op + np);

          // Adding the difference shifts the content left by that amount, so the new bar lands
          // where the old one was. The margin to the right edge is kept.
          mScrollOffset += adjust;

          mTrace.InfoTrace("TimeScale.SetToBarDataSeries(), AutoScrolled. LastBarTime: {0:MM/dd/yy HH:mm:ss}, New LastBarTime: {1:MM/dd/yy HH:mm:ss}", mLastBarTime, realtime);
        }

        if (series.Count > 0)
        {
          // Stores the newest time for the next call's visibility test and for CommitScroll.
          mLastBarTime = realtime;
        }
        else
        {
          mLastBarTime = DateTime.MaxValue;
        }

        // Re-anchors on the right edge, or on the last bar if it is visible, without raising
        // ScaleExpanded.
        CommitScroll(false);
      }
      catch (Exception ex)
      {
        // Errors leave the scale in whatever state was reached. They are traced, not rethrown.
        Tracing.ErrorTrace("TimeScale.SetToBarDataSeries(), Error: {0}", ex);
      }
      finally
      {
        // Records the final point count with the timer, including after an exception.
        if (Metrics.Tracking)
        {
          Metrics.TimeScaleUpdateTimer.Stop();
          Metrics.TimeScalePointCount.SetValue(mTimePoints.Count);
        }
      }
    }
    //------------------------------------------------------------------------

    public void DumpScaleTimes()
    {
      // Traces at most the first 100 points, which are the newest ones.
      for (int i = 0; (i < mTimePoints.Count) && (i < 100); i++)
      {
        mTrace.InfoTrace("SCALE: {0:MM/dd/yyyy HH:mm:ss.fff}", mTimePoints[i]);
      }
    }
    //------------------------------------------------------------------------

    public TimeRange GetPlotTimeRange()
    {
      // No offset: the range from the left edge to the right edge.
      return GetPlotTimeRange(0);
    }
    //------------------------------------------------------------------------

    public TimeRange GetPlotTimeRange(int offset)
    {
      // Number of intervals the plot width holds, in index units.
      float tickpixels = (mPlotRange.End - mPlotRange.Start) / mIntervalSize;
      float ctti = GetTimeIndex(mScrollTime);
      // Index at the right edge: the anchor index minus the offset converted to intervals. A
      // nonzero offset argument is added to the computed indices.
      float tmin = ctti - mScrollOffset / mIntervalSize + offset;
      DateTime tmintime = GetIndexTime(tmin);
      // Larger index means older time, so tmax is the left edge.
      float tmax = tmin + tickpixels + offset;
      DateTime tmaxtime = GetIndexTime(tmax);

      // Built from oldest to newest, so StartTime is the oldest visible time.
      TimeRange lreturn = new TimeRange(tmaxtime, tmintime);
      return lreturn;
    }
    //------------------------------------------------------------------------

    public float GetTimeIndex(DateTime time)
    {
      Range<DateTime> found;

      // An exact match gives its index. Otherwise the code treats -1 as not found and uses the out
      // range, which holds the stored neighbours of the time.
      int index = mTimePoints.IndexOf(time, out found);

      Range<DateTime> fnorm = found.Normalized();

      if (index == -1)
      {
        // An empty neighbour range means there are no points at all; index 0 is returned after
        // tracing.
        if (fnorm.IsEmpty)
        {
          Tracing.ErrorTrace("TimeScale.GetTimeIndex(), Time {0:MM/dd/yyyy HH:mm:ss.fff} not found and tree is empty", time);

          return 0;
        }

        // The time lies between two stored points: the index is interpolated linearly. With End at
        // 10:15 at index 3 and Start at 10:00 at index 4, 10:05 gives 3 + 10/15 = 3.667.
        if (fnorm.Start != fnorm.End)
        {
          double offs = (fnorm.End.Ticks - time.Ticks) / (double)(fnorm.End.Ticks - fnorm.Start.Ticks);
          Range<DateTime> upper;
          float lretval = (float)(mTimePoints.IndexOf(fnorm.End, out upper) + offs);
          return lretval;
        }
        else
        {
          // Only one neighbour exists, so the time is beyond the stored span. The index is
          // extrapolated by the fractional interval count from the load args, starting at that
          // neighbour's index.
          if (time > fnorm.End)
          {
            float cnt = mArgs.IntervalsBetweenF(time, fnorm.End);

            Range<DateTime> upper;
            float lretval = ((float)mTimePoints.IndexOf(fnorm.End, out upper)) + cnt;

            return lretval;
          }
          else
          {
            float cnt = mArgs.IntervalsBetweenF(time, fnorm.Start);

            Range<DateTime> upper;
            float lretval = ((float)mTimePoints.IndexOf(fnorm.Start, out upper)) + cnt;

            return lretval;
          }
        }
      }
      else
      {
        // Exact matches return whole-number indices, which Paint relies on to hit ticks.
        return index;
      }
    }
    //------------------------------------------------------------------------

    public DateTime GetIndexTime(float index)
    {
      // Negative indices lie past the newest point; the time is extrapolated by adding that many
      // intervals to the newest point.
      if (index < 0)
      {
        DateTime lreturn = mArgs.AddIntervals(mTimePoints.GetFirstItem(), index * -1);
        return lreturn;
      }
      else if (index >= mTimePoints.Count - 1)
      {
        // Indices at or past the oldest point are extrapolated backwards from it. With 10 points,
        // index 12 subtracts 3 intervals from the oldest time.
        DateTime lreturn = mArgs.AddIntervals(mTimePoints.GetLastItem(), (index - mTimePoints.Count + 1) * -1);
        return lreturn;
      }
      else
      {
        //
        // Exact time point matched
        if ((index % 1) == 0)
        {
          // A whole-number index inside the span returns the stored time itself.
          return mTimePoints[(int)index];
        }
        //
        // Interpolate
        else
        {
          // Interpolates between the neighbours. For index 2.25 with 10:30 at index 2 and 10:15 at
          // index 3, the result is 10:30 minus a quarter of 15 minutes, which is 10:26:15.
          DateTime d1 = mTimePoints[(int)Math.Floor(index)];
          DateTime d2 = mTimePoints[(int)Math.Ceiling(index)];
          DateTime dlret = d1.AddTicks(-(long)((d1.Subtract(d2).Ticks) * (index % 1)));
          return dlret;
        }
      }
    }
    //------------------------------------------------------------------------

    public float GetIndexPosition(float idx)
    {
      // Same mapping as GetTimePosition, but it starts from an index instead of a time.
      float ts = GetTimeIndex(mScrollTime);
      float tdelta = idx - ts;
      float tpos = mPlotRange.End - (tdelta * mIntervalSize);

      return tpos - mScrollOffset;
    }
    //------------------------------------------------------------------------

    public float GetTimePosition(DateTime time)
    {
      // Positions are relative to the anchor: x = PlotRange.End - (index - anchor index) *
      // IntervalSize - ScrollOffset.
      float ts = GetTimeIndex(mScrollTime);
      float tp = GetTimeIndex(time);
      float tdelta = tp - ts;
      // With End 800, interval 5 and offset 40, a time 3 indices older than the anchor sits at 800
      // - 15 - 40 = 745.
      float tpos = mPlotRange.End - (tdelta * mIntervalSize);

      return tpos - mScrollOffset;
    }
    //------------------------------------------------------------------------

    public DateTime GetPositionTime(float pos, bool snaptonearest)
    {
      // Inverse of GetTimePosition: finds the anchor's x, converts the pixel distance to
      // intervals, and subtracts it from the anchor index, because left means older.
      float ts = GetTimePosition(mScrollTime);
      float tdelta = (pos - ts) / mIntervalSize;
      float tt = GetTimeIndex(mScrollTime);
      float ttp = tt - tdelta;

      if (snaptonearest)
      {
        // Snapping rounds to a whole index, so the result is a stored or extrapolated scale time
        // rather than an interpolated one.
        ttp = (float)Math.Round(ttp, 0);
      }

      DateTime ltime = GetIndexTime(ttp);
      return ltime;
    }
    //------------------------------------------------------------------------

    public void ScrollBy(float amount)
    {
      // Moves the content without re-anchoring or raising events. CommitScroll has to be called
      // afterwards to re-base the anchor.
      mScrollOffset += amount;
    }
    //------------------------------------------------------------------------

    public void ZoomBy(float amount)
    {
      // Widens or narrows the intervals. The IntervalSize setter still clamps the result into 2 to
      // 100. A committed ScaleExpanded follows.
      IntervalSize = Math.Max(2, mIntervalSize + amount);
      CommitZoom();
    }
    //------------------------------------------------------------------------

    public float ScaleToPosition(TimePos pos)
    {
      // TimePos offsets are in intervals: an offset of 2 with 5 pixel intervals adds 10 pixels.
      float retval = GetTimePosition(pos.Time);

      retval += (pos.Offset * IntervalSize);

      return retval;
    }
    //------------------------------------------------------------------------

    public TimeRange GetTimeRangeCoveringPositionRange(Range<float> posrange, bool snaptonearest)
    {
      // Left pixel gives the older time, so the range comes out oldest first when posrange is
      // ordered left to right.
      DateTime start = GetPositionTime(posrange.Start, snaptonearest);
      DateTime end = GetPositionTime(posrange.End, snaptonearest);

      return new TimeRange(start, end);
    }
    //------------------------------------------------------------------------

    public ScrollerParams GetScrollerParams()
    {
      // Snapshot of this scale and its current interval size, for creating a Scroller.
      return new ScrollerParams(this, mIntervalSize);
    }
    //------------------------------------------------------------------------

    public void PaintTrackLabel(Graphics g, RectangleF rect, Font font, DateTime tracktime, Color color)
    {
      //
      // Find the position of the label, and check against plot boundaries
      float tr = GetTimePosition(tracktime);
      // A marker left of the axis area draws nothing.
      if (tr < rect.Left) { return; }

      // Saving the graphics state keeps the smoothing change from leaking to later drawing; the
      // state is restored even on error.
      GraphicsState gs = g.Save();
      try
      {
        g.SmoothingMode = SmoothingMode.HighSpeed;

        using (DisposableCollection objs = new DisposableCollection())
        {
          Brush labelbackground = new SolidBrush(DrawingUtil.Lighten(color, 180));
          objs.Add(labelbackground);

          Brush labelbrush = new SolidBrush(color);
          objs.Add(labelbrush);

          Pen llinepen = new Pen(color);
          objs.Add(llinepen);

          StringFormat labelformat = new StringFormat(StringFormat.GenericTypographic);
          labelformat.Trimming = StringTrimming.None;
          labelformat.Alignment = StringAlignment.Center;
          labelformat.LineAlignment = StringAlignment.Near;
          labelformat.FormatFlags |= StringFormatFlags.NoWrap;

          string labeltext = String.Empty;

          DateTimeDisplay tt = DateTimeDisplay.Create(tracktime);

          // Intraday bars use the formatter's time and date formats, on two lines. Longer bars
          // show the month and year, plus the day unless the bars are monthly.
          if (mArgs.BarInterval < BarInterval.OneDay)
          {
            TimeScaleLabelFormatter slf = new TimeScaleLabelFormatter(mArgs.BarInterval, mIntervalSize, g, font);
            objs.Add(slf);

            string formattedtimelabel = String.Format(slf.LabelFormatString, tt.LocalDate);
            string formatteddatelabel = String.Format(slf.DateLabelFormatString, tt.LocalDate);

            labeltext = String.Format("{0:}\r\n{1}", formattedtimelabel, formatteddatelabel);
          }
          else
          {
            if (mArgs.BarInterval.Interval == ChartInterval.Month)
            {
              labeltext = String.Format("{0:MMM}\r\n{0:yyyy}", tt.LocalDate);
            }
            else
            {
              labeltext = String.Format("{0:MMM dd}\r\n{0:yyyy}", tt.LocalDate);
            }
            
          }

          // Measures with no width limit so that the two-line text is not wrapped. Padding adds 4
          // pixels of width and 1 of height.
          SizeF labelsize = g.MeasureString(labeltext, font, int.MaxValue, labelformat);
          //
          // some padding
          labelsize = new SizeF(labelsize.Width + 4, labelsize.Height + 1);

          // Make the rect a little wider than it needs to be for text
          RectangleF labelrect = new RectangleF(
            tr - (labelsize.Width / 2),
            rect.Top + 10,
            labelsize.Width,
            labelsize.Height);

          GraphicsPath llabelpath = new GraphicsPath();
          objs.Add(llabelpath);

          // Outlines a callout: a short stem down from the axis top, diagonals out to the label
          // box, and the box itself.
          llabelpath.AddLine(tr, rect.Top, tr, rect.Top + 4);
          llabelpath.AddLine(tr, rect.Top + 4, labelrect.Left, labelrect.Top);
          llabelpath.AddLine(labelrect.Left, labelrect.Top, labelrect.Left, labelrect.Bottom);
          llabelpath.AddLine(labelrect.Left, labelrect.Bottom, labelrect.Right, labelrect.Bottom);
          llabelpath.AddLine(labelrect.Right, labelrect.Bottom, labelrect.Right, labelrect.Top);
          llabelpath.AddLine(labelrect.Right, labelrect.Top, tr, rect.Top + 4);
          llabelpath.CloseFigure();

          g.FillPath(labelbackground, llabelpath);
          g.DrawPath(llinepen, llabelpath);

          // Text is centred on the marker x, just below the stem.
          g.DrawString(labeltext, font, labelbrush, new PointF(tr, rect.Top + 8), labelformat);
        }
      }
      catch (Exception ex)
      {
        Tracing.ErrorTrace("TimeScale.PaintTrackLabel(), Rendering error: {0}", ex);
      }
      finally
      {
        g.Restore(gs);
      }
    }
    //------------------------------------------------------------------------

    public ScrollerParams Paint(Graphics g, RectangleF rect, Font font, DisplayProperties dp)
    {
      // Weekly and longer bars use the month based Paint2 layout instead of interval ticks.
      if (mArgs.BarInterval >= new BarInterval(ChartType.Bar, ChartInterval.Week, 1, 0))
      {
        return Paint2(g, rect, font, dp);
      }

      // Returned even when painting is skipped, so the caller can always start mouse scrolling.
      ScrollerParams retval = new ScrollerParams(this, mIntervalSize);

      //
      // Calculate displayed time range
      TimeRange plotrange = GetPlotTimeRange();

      // An empty plot range means there is nothing to draw; the metrics timer is not started in
      // that case.
      if (plotrange.IsEmpty)
      {
        mTrace.InfoTrace("TimeScale.Paint(), Aborting paint because plot time range is empty.");
        return retval;
      }

      // Smoothing is switched off for the axis and restored from the saved state afterwards.
      GraphicsState state = g.Save();
      g.SmoothingMode = SmoothingMode.HighSpeed;

      try
      {
        if (Metrics.Tracking)
        {
          Metrics.TimeScalePaintTimer.Start();
        }

        DataLoadArgs args = mArgs;
        if (args.IsTimeBased == false)
        {
          // Bars that are not time based are labelled as if they were one-hour bars, so the
          // formatter has a time step to work with.
          args = mArgs.With(ChartType.Bar, BarInterval.OneHour, null, null, null, null, null, null);
        }

        //
        // Calculate start and end ticker of the plot range
        int idxa = (int)Math.Ceiling(GetTimeIndex(plotrange.StartTime));
        // Ceiling of the oldest visible index and floor of the newest keep the loop on whole
        // indices inside the view.
        int idxe = (int)Math.Floor(GetTimeIndex(plotrange.EndTime));

        if (idxe < -10000)
        {
          Tracing.InfoTrace("TimeScale.Paint(), plot time range: {0}, idxend: {1}, idxstart: {2}, # time points: {3}, start: {4}, end: {5}", plotrange, idxa, idxe, mTimePoints.GetFirstItem(), mTimePoints.GetLastItem());

          System.Diagnostics.Debugger.Break();
        }

        // Collects the x positions of labelled ticks for GetIntervalPositions.
        ArrayList positions = new ArrayList();
        ArrayList scalebreakpositions = new ArrayList();

        using (DisposableCollection objs = new DisposableCollection())
        {
          Pen lining = new Pen(dp.ForeColor);
          objs.Add(lining);

          Brush fillingBrush = new SolidBrush(dp.ForeColor);
          objs.Add(fillingBrush);

          // The formatter picks the tick and label spacing and the formats for the current
          // interval and zoom.
          TimeScaleLabelFormatter slf = new TimeScaleLabelFormatter(args.BarInterval, mIntervalSize, g, font);

          objs.Add(slf);

          //
          // Find the appropriate offset to make sure that the tick marks at start date of the day get the labels
          int offset = args.IntervalsBetween(args.BarInterval.BaseTime, args.BarInterval.BaseTime, mTimePoints.GetLastItem().Date, mTimePoints.GetLastItem()) % slf.LabelInterval;

          //
          // hour ticks
          for (int i = idxa; i >= idxe; i--)
          {
            // Loops from the oldest visible index down to the newest, so x grows with each step.
            DateTime ti = GetIndexTime(i);

            float x = GetTimePosition(ti);

            // Ticks whose rounding puts them outside the plot range are skipped.
            if (mPlotRange.Contains(x) == false) { continue; }

            //
            // Check whether we are on a tick
            if (((i % slf.TickMarkInterval) == 0) || (((i + offset) % slf.LabelInterval) == 0))
            {
              // Short 2 pixel tick every TickMarkInterval indices or on a label index.
              g.DrawLine(lining, x, rect.Top, x, rect.Top + 2);

              //
              // Check whether we're on a label
              if (((i + offset) % slf.LabelInterval) == 0)
              {
                // Label indices get a longer 5 pixel tick and the formatted time text below it.
                // The offset aligns labels to day starts: 6 intervals past the day start with a
                // label interval of 4 gives an offset of 2.
                g.DrawLine(lining, x, rect.Top, x, rect.Top + 5);

                float y = rect.Top + 6;

                PointF p = new PointF(x, y);

                DateTimeDisplay dtd = DateTimeDisplay.Create(ti);

                string label = String.Format(slf.LabelFormatString, dtd.LocalDate);
                g.DrawString(label, slf.ScaleLabelFont, fillingBrush, p, slf.LabelStringFormat);

                // Only labelled ticks are recorded as interval positions.
                positions.Add(x);
              }
            }
          }

          //
          // date labels
          TimeRange daterange = mDataTimeRange.Expanded(GetPlotTimeRange());
          // Date labels are planned over the data range expanded by the visible range. Daily bars
          // truncate to month starts, and intraday bars truncate to midnight.
          if (args.BarInterval.Interval == ChartInterval.Day)
          {
            daterange = new TimeRange(new DateTime(daterange.StartTime.Year, daterange.StartTime.Month, 1), new DateTime(daterange.EndTime.Year, daterange.EndTime.Month, 1));
          }
          else
          {
            daterange = new TimeRange(new DateTime(daterange.StartTime.Year, daterange.StartTime.Month, daterange.StartTime.Day), new DateTime(daterange.EndTime.Year, daterange.EndTime.Month, daterange.EndTime.Day));
          }

          DateTime labeltime = daterange.StartTime;

          ArrayList datelabels = new ArrayList();

          // Tries the fine label step first: months for daily bars, days for intraday bars.
          bool drawmonthlylabels = true;
          while (labeltime <= daterange.EndTime)
          {
            DateTime next = labeltime;
            if (args.BarInterval.Interval == ChartInterval.Day)
            {
              next = labeltime.AddMonths(1);
            }
            else
            {
              next = labeltime.AddDays(1);
            }

            float p1 = GetTimePosition(labeltime);
            float p2 = GetTimePosition(next);

            // If any single step is narrower than a date label, the coarser layout is used for the
            // whole axis.
            if (p2 - p1 < slf.DateLabelWidth)
            {
              drawmonthlylabels = false;
              break;
            }

            labeltime = next;
          }

          // Labels are placed only across the visible range, truncated the same way.
          plotrange = GetPlotTimeRange();
          if (args.BarInterval.Interval == ChartInterval.Day)
          {
            plotrange = new TimeRange(new DateTime(plotrange.StartTime.Year, plotrange.StartTime.Month, 1), new DateTime(plotrange.EndTime.Year, plotrange.EndTime.Month, 1));              
          }
          else
          {
            plotrange = new TimeRange(new DateTime(plotrange.StartTime.Year, plotrange.StartTime.Month, plotrange.StartTime.Day), new DateTime(plotrange.EndTime.Year, plotrange.EndTime.Month, plotrange.EndTime.Day));
          }
          // Daily bars use monthly labels, or quarterly labels from January of the start year when
          // months are too narrow.
          if (args.BarInterval.Interval == ChartInterval.Day)
          {
            if (drawmonthlylabels)
            {
              labeltime = plotrange.StartTime;
              while (labeltime <= plotrange.EndTime)
              {
                datelabels.Add(new DateLabel(labeltime, Math.Max(mPlotRange.Start, GetTimePosition(labeltime))));
                labeltime = labeltime.AddMonths(1);
              }
            }
            else
            {
              // Quarterly labels start in January so that they fall on January, April, July and
              // October.
              labeltime = new DateTime(plotrange.StartTime.Year, 1, 1);
              while (labeltime <= plotrange.EndTime)
              {
                datelabels.Add(new DateLabel(labeltime, Math.Max(mPlotRange.Start, GetTimePosition(labeltime))));
                labeltime = labeltime.AddMonths(3);
              }
            }
          }
          else
          {
            if (drawmonthlylabels)
            {
              labeltime = plotrange.StartTime;
              while (labeltime <= plotrange.EndTime)
              {
                datelabels.Add(new DateLabel(labeltime, Math.Max(mPlotRange.Start, GetTimePosition(labeltime))));
                labeltime = labeltime.AddDays(1);
              }
            }
            else
            {
              labeltime = plotrange.StartTime;
              // Weekly labels are moved forward to the first Monday on or after the start day.
              while (labeltime.DayOfWeek != DayOfWeek.Monday)
              {
                labeltime = labeltime.AddDays(1);
              }
              while (labeltime <= plotrange.EndTime)
              {
                datelabels.Add(new DateLabel(labeltime, Math.Max(mPlotRange.Start, GetTimePosition(labeltime))));
                labeltime = labeltime.AddDays(7);
              }
            }
          }


          // Each label's free width is the distance to the next label; positions clamped to the
          // left edge shrink that width.
          if (datelabels.Count > 1)
          {
            DateLabel d1 = datelabels[0] as DateLabel;

            for (int i = 1; i < datelabels.Count; i++)
            {
              DateLabel d2 = datelabels[i] as DateLabel;

              d1.AvailWidth = d2.Position - d1.Position;
              d1 = d2;
            }
          }

          // The last label may use the width up to the right edge.
          if (datelabels.Count > 0)
          {
            ((DateLabel)datelabels[datelabels.Count - 1]).AvailWidth = mPlotRange.End - ((DateLabel)datelabels[datelabels.Count - 1]).Position;
          }

          // Date labels are drawn on the second line, below the time labels.
          float datey = rect.Top + 6 + ((float)font.Height);
          for (int i = 0; i < datelabels.Count; i++)
          {
            DateLabel label = datelabels[i] as DateLabel;

            // Labels without room for their text are skipped, leaving a gap in the row.
            if (label.AvailWidth > slf.DateLabelWidth)
            {
              string datestr = String.Format(slf.DateLabelFormatString, label.Date.LocalDate);
              PointF p = new PointF(label.Position, datey);

              // A label whose real time is on screen gets a separator line and its text moved
              // right of it. A label clamped to the left edge is drawn without the line.
              if (GetTimePosition(label.Date.SystemDate) >= mPlotRange.Start)
              {
                g.DrawLine(Pens.Black, label.Position, datey, label.Position, datey + font.Height);
                p = new PointF(label.Position + (slf.DateLabelFont.Height / 2), datey);
              }

              g.DrawString(datestr, slf.DateLabelFont, fillingBrush, p, slf.DateLabelStringFormat);
            }
          }



        }
        //
        // Update the tickmark positions
        mIntervalPositions = (float[])positions.ToArray(typeof(float));
        // Both arrays are replaced only when painting succeeds; after an exception the previous
        // positions remain.
        mScaleBreakPositions = (float[])scalebreakpositions.ToArray(typeof(float));
      }
      catch (Exception ex)
      {
        // Paint errors are traced, and the method still returns the scroller parameters.
        Tracing.ErrorTrace("TimeScale.Paint(), Rendering error: {0}", ex);
      }
      finally
      {
        if (Metrics.Tracking)
        {
          Metrics.TimeScalePaintTimer.Stop();
        }

        g.Restore(state);
      }

      g.Restore(state);
      return retval;
    }
    //------------------------------------------------------------------------

    public ScrollerParams Paint2(Graphics g, RectangleF rect, Font font, DisplayProperties dp)
    {
      // Scroller parameters for the caller, made before any drawing and returned even if the plot
      // range is empty.
      ScrollerParams retval = new ScrollerParams(this, mIntervalSize);

      //
      // Calculate displayed time range
      TimeRange plotrange = GetPlotTimeRange();

      // Skips painting when the visible time range is empty.
      if (plotrange.IsEmpty)
      {
        mTrace.InfoTrace("TimeScale.Paint(), Aborting paint because plot time range is empty.");
        return retval;
      }

      // Keeps the smoothing change local; the state is restored before returning.
      GraphicsState state = g.Save();
      g.SmoothingMode = SmoothingMode.HighSpeed;

      ArrayList months = new ArrayList();

      if (Metrics.Tracking)
      {
        Metrics.TimeScalePaintTimer.Start();
      }

      //
      // Calculate start and end ticker of the plot range
      int idxa = (int)Math.Ceiling(GetTimeIndex(new DateTime(plotrange.StartTime.Year, plotrange.StartTime.Month, 1, 0, 0, 0)));
      int idxe = (int)Math.Floor(GetTimeIndex(new DateTime(plotrange.EndTime.Year, plotrange.EndTime.Month, 1, 0, 0, 0)));

      // Month starts of the visible range, converted to local display dates, bound the label loop.
      DateTime startdate = DateTimeDisplay.Create(new DateTime(plotrange.StartTime.Year, plotrange.StartTime.Month, 1, 0, 0, 0)).LocalDate;
      DateTime enddate = DateTimeDisplay.Create(new DateTime(plotrange.EndTime.Year, plotrange.EndTime.Month, 1, 0, 0, 0)).LocalDate;


      using (DisposableCollection objs = new DisposableCollection())
      {
        // Centred, unwrapped, untrimmed text so that each label sits on its tick.
        StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
        sf.Trimming = StringTrimming.None;
        sf.Alignment = StringAlignment.Center;
        sf.LineAlignment = StringAlignment.Near;
        sf.FormatFlags |= StringFormatFlags.NoWrap;

        Pen lp = new Pen(dp.ForeColor);
        objs.Add(lp);

        Brush labelbrush = new SolidBrush(dp.ForeColor);
        objs.Add(labelbrush);

        // Bold variant used for the year labels shown in January.
        Font labelfont = new Font(font, FontStyle.Bold);
        objs.Add(labelfont);

        //
        // Calculate what the ideal step size is. Depending on whether the months will be too narrow,
        // fewer unit steps can be chosen with the possibility of allowing the label to display vertically
        float d1 = GetTimePosition(startdate);
        // Width of one month on screen, measured from the first visible month.
        float d2 = GetTimePosition(startdate.AddMonths(1));
        float monthwidth = d2 - d1;

        int offsetsize = 1;

        // Uses the measured width of the text "MMM" plus 5 pixels as the space one label needs.
        SizeF mmmsz = g.MeasureString("MMM", font, new PointF(0, 0), sf);
        // Labels every month when one month is wide enough.
        if ((mmmsz.Width + 5) < monthwidth)
        {
          offsetsize = 1;
        }
        else if ((mmmsz.Width + 5) < (2 * monthwidth))
        {
          // Every second month, starting in March, gives March, May and so on round to January, so
          // a year label still appears.
          offsetsize = 2;
          startdate = new DateTime(startdate.Year, 3, 1, 0, 0, 0);
        }
        else if ((mmmsz.Width + 5) < (3 * monthwidth))
        {
          // Every fourth month, starting in May, gives May, September and January.
          offsetsize = 4;
          startdate = new DateTime(startdate.Year, 5, 1, 0, 0, 0);
        }
        else
        {
          // Only yearly labels, each on January 1.
          offsetsize = 12;
          startdate = new DateTime(startdate.Year, 1, 1, 0, 0, 0);
        }

        if (offsetsize > 0)
        {
          DateTime tt = startdate;

          // Steps from the start month to the last visible month by the chosen number of months.
          while (tt <= enddate)
          {
            float xpos = GetTimePosition(tt);

            // Only months inside the visible time range get a tick and a label.
            if (plotrange.Contains(tt))
            {
              g.DrawLine(lp, xpos, rect.Top, xpos, rect.Top + 5);

              // January shows the year in bold; other months show their abbreviated name.
              if (tt.Month == 1)
              {
                float y = rect.Top + 6;

                PointF p = new PointF(xpos, y);
                string monthyearstr = String.Format("{0:yyyy}", tt);

                g.DrawString(monthyearstr, labelfont, labelbrush, p, sf);
                months.Add(xpos);
              }
              else
              {
                float y = rect.Top + 6;

                PointF p = new PointF(xpos, y);
                string monthyearstr = String.Format("{0:MMM}", tt);

                g.DrawString(monthyearstr, font, labelbrush, p, sf);
                months.Add(xpos);
              }
            }

            // Advances by the chosen number of months, keeping the same day of the month.
            tt = tt.AddMonths(offsetsize);
          }
        }
      }

      g.Restore(state);

      if (Metrics.Tracking)
      {
        Metrics.TimeScalePaintTimer.Stop();
      }

      // Month tick positions replace the interval positions that Paint would otherwise set.
      mIntervalPositions = (float[])months.ToArray(typeof(float));

      return retval;
    }
    //------------------------------------------------------------------------

    #endregion

    //------------------------------------------------------------------------

    #region Support classes

    private class DateLabel
    {
      /// <summary>
      /// Planned date label: the display form of its date and its x position clamped to the plot
      /// start. Paint fills AvailWidth later to decide whether the label fits.
      /// </summary>
      public readonly DateTimeDisplay Date;
      public readonly float Position;
      //--
      public float AvailWidth = 0;

      //--

      public DateLabel(DateTime date, float pos)
      {
        Date = DateTimeDisplay.Create(date);
        Position = pos;
      }
    }

//------------------------------------------------------------------------
    public event EventHandler<TimeScaleExpandedEventArgs> ScaleExpanded;
//------------------------------------------------------------------------

    internal class ScrollerParams
    {
      /// <summary>
      /// Pairs a scale with the interval size at the time of creation, for starting a Scroller.
      /// </summary>
      public readonly TimeScale Scale;
      public readonly float IntervalSize;

      public ScrollerParams(TimeScale scale, float intvlsize)
      {
        Scale = scale;
        IntervalSize = intvlsize;
      }
    }
//------------------------------------------------------------------------

    internal class Scroller : IMouseHandler
    {
      /// <summary>
      /// Drag state for one mouse gesture. The offset and zoom at the start are kept so that each
      /// move is applied from the start, not added to the previous move.
      /// </summary>
      private ScrollerParams mScrollerParams;
      private float mStartPos;
      private float mScrollOffset;
      private ScrollType mScrollType;
      private float mStartZoomLevel;

      //--

      public enum ScrollType
      {
        None,
        DragScroll,
        DragZoom,
      }

      //--

      public static Scroller CreateScroller(ScrollerParams scrollerparams, Point startpt, bool zoommode)
      {
        // Without parameters there is nothing to scroll. Zoom mode selects drag zoom and anything
        // else selects drag scroll.
        if (scrollerparams == null) { return null; }

        PointF startptf = new PointF(startpt.X, startpt.Y);

        ScrollType scrolltype = ScrollType.None;

        if (zoommode == true)
        {
          scrolltype = ScrollType.DragZoom;
        }
        else
        {
          scrolltype = ScrollType.DragScroll;
        }

        if (scrolltype == ScrollType.None) { return null; }

        return new Scroller(scrollerparams, startptf.X, scrolltype);
      }
//------------------------------------------------------------------------

      private Scroller(ScrollerParams scrollerparams, float startpos, ScrollType scrolltype)
      {
        mScrollerParams = scrollerparams;
        mStartPos = startpos;
        // Offset and zoom level captured when the drag starts.
        mScrollOffset = scrollerparams.Scale.GetScrollOffset();
        mScrollType = scrolltype;
        mStartZoomLevel = scrollerparams.Scale.IntervalSize;

        // Drag scroll blocks CommitScroll until MouseUp, so the anchor stays fixed during the
        // gesture.
        if (mScrollType == ScrollType.DragScroll)
        {
          mScrollerParams.Scale.BeginScroll();
        }
      }
//------------------------------------------------------------------------
      public ScrollType MouseScrollType { get { return mScrollType; } }
//------------------------------------------------------------------------

      public void MouseMove(System.Windows.Forms.MouseEventArgs e)
      {
        if (mScrollType == ScrollType.DragScroll)
        {
          // Dragging right makes the offset smaller, which moves the content right with the mouse.
          // The pixel delta is truncated to whole pixels.
          int so = (int)(mStartPos - e.X);
          mScrollerParams.Scale.SetScrollOffset(mScrollOffset + so);
        }
        else if (mScrollType == ScrollType.DragZoom)
        {
          // Drag zoom: every 8 pixels of leftward drag add one pixel of interval width. From 5, a
          // 40 pixel drag gives 10, still clamped to 2 to 100.
          float snap = 8;
          float delta = (mStartPos - e.X);
          float newzoom = delta / snap;
          mScrollerParams.Scale.SetIntervalSize(mStartZoomLevel + newzoom);
          mScrollerParams.Scale.OnConfigChanged();
        }
      }
//------------------------------------------------------------------------

      public void MouseDown(System.Windows.Forms.MouseEventArgs e) { }
//------------------------------------------------------------------------

      public void MouseUp(System.Windows.Forms.MouseEventArgs e)
      {
        // EndScroll has to come before CommitScroll, because CommitScroll returns at once while
        // scrolling is flagged.
        if (mScrollType == ScrollType.DragScroll)
        {
          mScrollerParams.Scale.EndScroll();
          mScrollerParams.Scale.CommitScroll();
        }
        else if (mScrollType == ScrollType.DragZoom)
        {
          // Zoom is committed by raising ScaleExpanded with the final width.
          mScrollerParams.Scale.CommitZoom();
        }
      }
//------------------------------------------------------------------------

      public void MouseLeave(EventArgs e) { }
//------------------------------------------------------------------------

      public void Cancel() { }
    }

    //------------------------------------------------------------------------

    #endregion

    //------------------------------------------------------------------------

    #region Internal functions

    internal void BeginScroll()
    {
      // Set by Scroller at the start of a drag scroll.
      mScrolling = true;
    }
//------------------------------------------------------------------------

    internal void EndScroll()
    {
      mScrolling = false;
    }
//------------------------------------------------------------------------

    internal float GetScrollOffset()
    {
      // Read by Scroller as the base for a drag.
      return mScrollOffset;
    }
//------------------------------------------------------------------------

    internal void SetScrollOffset(float offset)
    {
      // Live drag update without re-anchoring. The margin percent follows the offset: 150 pixels
      // on a 1000 pixel plot gives 15, truncated to an integer.
      mScrollOffset = offset;

      mScaleMargin = (int)((mScrollOffset * 100) / (mPlotRange.End - mPlotRange.Start));

      // Uncommitted expansion notice so that listeners can react during the drag.
      OnScaleExpanded(false);
    }
//------------------------------------------------------------------------

    internal void SetIntervalSize(float intvlsz)
    {
      // Goes through the clamping setter.
      IntervalSize = intvlsz;
      OnScaleExpanded(false);
    }
//------------------------------------------------------------------------

    internal void OnScaleChanged()
    {
      // Raised when the break method or the break display setting changes.
      if (ScaleChanged != null)
      {
        ScaleChanged(this, new EventArgs());
      }
    }
//------------------------------------------------------------------------

    internal void CommitScroll()
    {
      CommitScroll(true);
    }
//------------------------------------------------------------------------

    internal void CommitScroll(bool expand)
    {
      // Ignored during a drag scroll; MouseUp calls it again once the drag ends.
      if (mScrolling) { return; }

      //
      // Update the scroll time
      mScrollTime = GetPositionTime(mPlotRange.End, false);
      // Re-anchors on the time at the right edge with a zero offset. The view stays as it was, but
      // later math starts from the right edge.
      mScrollOffset = 0;

      //
      // If we can see the last bar, scroll to it.
      TimeRange ptrange = GetPlotTimeRange();
      // If the newest bar is visible, it becomes the anchor and the offset keeps it at its current
      // x. Later loads can then shift the view by that bar's movement.
      if (ptrange.Contains(mLastBarTime))
      {
        float linepos = GetTimePosition(mLastBarTime);

        mScrollOffset = (mPlotRange.End - linepos);
        mScrollTime = mLastBarTime;
      }

      // SetToBarDataSeries passes false and so suppresses the event.
      if (expand)
      {
        OnScaleExpanded(true);
      }

      mTrace.Trace("TimeScale.CommitScroll(), ScrollTime: {0:MM/dd/yy HH:mm:ss}, Offset: {1}", mScrollTime, mScrollOffset);
    }
//------------------------------------------------------------------------

    internal void CommitZoom()
    {
      // Signals listeners that the zoom has settled.
      OnScaleExpanded(true);
    }
//------------------------------------------------------------------------

    internal void OnScaleExpanded(bool committed)
    {
      // The visible range is computed only when someone listens.
      if (ScaleExpanded != null)
      {
        TimeRange ptrange = GetPlotTimeRange();
        // Same rounding as LastVisibleTime: the oldest visible time rounded down to the interval
        // grid.
        DateTime lvt = mArgs.RoundDownToInterval(ptrange.StartTime.Date, ptrange.StartTime);

        mTrace.Trace("TimeScale.OnScaleExpanded(), lastvisibletime = {0:MM/dd/yy HH:mm:ss}", lvt);

        TimeScaleExpandedEventArgs args = new TimeScaleExpandedEventArgs(lvt, committed);

        ScaleExpanded(this, args);
      }
    }
//------------------------------------------------------------------------

    internal void OnConfigChanged()
    {
      // Raised during drag zoom so that configuration views can show the new interval size.
      if (ConfigChanged != null)
      {
        ConfigChanged(this, new EventArgs());
      }
    }
//------------------------------------------------------------------------

    #endregion

    //------------------------------------------------------------------------

    #region Private members

    private void SetDefaultScale()
    {
      SetDefaultScale(HighResolutionDateTime.Now);
    }
//------------------------------------------------------------------------

    private void SetDefaultScale(DateTime currtime)
    {
      // Drops all data points; the scale then holds a single seed point.
      mTimePoints.Clear();
      mLastBarTime = DateTime.MaxValue;

      mDataTimeRange = new TimeRange();

      // The seed is the given time rounded to the nearest interval of the current args, with its
      // day as the base. All positions are extrapolated from it until data arrives.
      mScrollTime = mArgs.RoundToNearestInterval(currtime.Date, currtime);

      mLastBarTime = DateTime.MaxValue;

      mScrollOffset = 0;

      // One seed point keeps the first and last item lookups valid.
      mTimePoints.Add(mScrollTime);

      // Commits so that the anchor sits on the right edge and listeners see the new range.
      CommitScroll();
    }
//------------------------------------------------------------------------

    #endregion

    //------------------------------------------------------------------------

    #region IConfigurable Members

    public string ObjectName
    {
      get
      {
        return "Time Scale";
      }
    }
//------------------------------------------------------------------------

    public string ObjectId
    {
      get
      {
        // Unique per instance, from the Guid made in the constructor.
        return mId.ToString();
      }
    }
//------------------------------------------------------------------------

    public string Category
    {
      get
      {
        return "General";
      }
    }
//------------------------------------------------------------------------

    public bool FilterProperty(string propertyname)
    {
      // Returns false for every property name and so filters none; IsEnabled returns true for
      // every name.
      return false;
    }
//------------------------------------------------------------------------

    public bool IsEnabled(string propertyname)
    {
      return true;
    }

    //------------------------------------------------------------------------

    #endregion
  }
}
