/*
 * Computes a Parabolic SAR trailing-stop series from the bars of a bar data provider and stores
 * one SARValue per bar in its own DataSeries. Each stored value carries the full loop state
 * (position, acceleration factor, extreme high and low, bar index), so Update can drop points
 * newer than the provider's base bar and resume from the last kept point instead of starting over.
 * ReCompute and an Update with fewer than two stored points rebuild from the first bar. Changes to
 * the internal series are re-raised as this object's DataSourceUpdated event.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Computations
{
  class ParabolicSAR : IComputation, IDataProvider
  {
    public static readonly DataDefinition               DataDef;
        
    /// <summary>
    /// Stays null when the provider does not hold a BarDataSeries, which makes every Compute call
    /// return without output.
    /// </summary>
    private BarDataSeries                               mBars = null;
    private DataSeries                                  mData = new DataSeries();

    /// <summary>
    /// Starting acceleration factor and also the step added on each new extreme; mMaxAcclFactor
    /// caps the running factor.
    /// </summary>
    private double                                      mAcclFactor = 0.02;
    private double                                      mMaxAcclFactor = 0.2;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    public DataDefinition         DataDefinition { get { return DataDef; } }
    public IDataSource            Data { get { return mData; } }

    /// <summary>
    /// Holds the SAR together with every loop variable at that bar, so a later Compute can restart
    /// from it.
    /// </summary>
    public class SARValue : IDataPointValue
    {
      private readonly DateTime                         mTime;
      public readonly double                            SAR;
      public readonly Position                          Position;
      public readonly double                            AF;
      public readonly double                            HighPoint;
      public readonly double                            LowPoint;
      public readonly int                               DataIndex;

      public SARValue(DateTime time, double sar, Position pos, double af, double hp, double lp, int idx)
      {
        mTime = time;
        SAR = sar;
        Position = pos;
        AF = af;
        HighPoint = hp;
        LowPoint = lp;
        DataIndex = idx;
      }
      public double                                     Value { get { return SAR; } }
      public DateTime                                   Time { get { return mTime; } }
      /// <summary>
      /// Returns the whole SARValue rather than the number, so readers of the untyped value get
      /// access to all state fields.
      /// </summary>
      object                                              IDataSourceValue.Value { get { return this; } }
    }
    public enum Position
    {
      Long,
      Short
    }
    public ParabolicSAR(IDataProvider provider, double af, double maxaf)
    {
      if (provider.Data is BarDataSeries)
      {
        mBars = provider.Data as BarDataSeries;
      }
      else
      {
        Tracing.ErrorTrace("ParabolicSAR(), Provider must be a BarDataSeries.");
        mBars = null;
      }
      mAcclFactor = af;
      mMaxAcclFactor = maxaf;
      // Forwards the internal series' update notifications; a storage series passed to the other
      // constructor is subscribed the same way.
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }
    public ParabolicSAR(IDataProvider provider, double af, double maxaf, DataSeries storage)
    {
      if (provider.Data is BarDataSeries)
      {
        mBars = provider.Data as BarDataSeries;
      }
      else
      {
        Tracing.ErrorTrace("ParabolicSAR(), Provider must be a BarDataSeries.");
        mBars = null;
      }
      mAcclFactor = af;
      mMaxAcclFactor = maxaf;
      mData = storage;
      mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
    }

    /// <summary>
    /// Re-raises the series event with this object as sender and traces any exception a subscriber
    /// throws instead of letting it reach the series.
    /// </summary>
    void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
    {
      if (DataSourceUpdated != null)
      {
        try
        {
          DataSourceUpdated(this, e);
        }
        catch (Exception ex)
        {
          Tracing.ErrorTrace("ParabolicSAR.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
        }
      }
    }
    public void ReCompute()
    {
      mData.Clear();
      Compute(null);
    }
    public void Update()
    {
      // With fewer than two stored points there is no earlier point to resume from, so the series
      // is rebuilt from scratch.
      if (mData.Count < 2)
      {
        mData.Clear();
        Compute(null);
      }
      else
      {
        SARValue startpoint = null;
        if (mBars != null)
        {
          IBarDataPoint bdp = mBars.GetExData("BaseDataPoint") as IBarDataPoint;
          if (bdp != null)
          {
            IDataPointValue newend = mData.GetLastItem();
            // Drops stored points later than the provider's base bar so that those bars are
            // computed again.
            while (newend != null && newend.Time > bdp.Time)
            {
              mData.RemoveDataPoint(newend);
              newend = mData.GetLastItem();
            }
            startpoint = newend as SARValue;
          }
        }
        if (startpoint == null)
        {
          startpoint = mData.GetLastItem() as SARValue;
        }
        Compute(startpoint);
      }
    }
    public void Reset()
    {
      mData.Clear();
    }

    private void Compute(SARValue startpt)
    {
      // Needs at least two bars, because each step reads the previous bar; nothing is cleared in
      // this case.
      if (mBars == null || mBars.Count < 2) return;
      if (mAcclFactor <= 0)
      {
        mData.Clear();
        return;
      }
      // EndUpdate in the finally block keeps BeginUpdate and EndUpdate paired even when a step
      // throws.
      mData.BeginUpdate();
      try
      {
        int i = 1;
        double sar = 0;
        Position pos = Position.Long;
        double af = mAcclFactor;
        double hp = 0;
        double lp = 0;

        if (startpt != null)
        {
          // Resumes from the point before startpt, so startpt's own bar is recalculated at
          // DataIndex + 1.
          SARValue sv = (mData.GetPreceedingItem(startpt.Time)) as SARValue;
          i = sv.DataIndex + 1;
          sar = sv.SAR;
          pos = sv.Position;
          af = sv.AF;
          hp = sv.HighPoint;
          lp = sv.LowPoint;
        }
        else
        {
          // A fresh run starts long, with the SAR at the first bar's low and both extremes taken
          // from that bar.
          IBarDataPoint bd = mBars[0];
          sar = bd.Low;
          hp = bd.High;
          lp = bd.Low;
          mData.AddDataPoint(new SARValue(bd.Time, sar, pos, af, hp, lp, 0));
        }
        for (; i < mBars.Count; i++)
        {
          IBarDataPoint bd = mBars[i];
          double prevlow = bd.Low;
          double prevhigh = bd.High;
          // i is at least 1 here, so these always hold the previous bar's low and high.
          if (i > 0)
          {
            IBarDataPoint prevd = mBars[i - 1];
            prevlow = prevd.Low;
            prevhigh = prevd.High;
          }
          // Moves the SAR toward the extreme by af; e.g. sar 10, hp 12, af 0.02 gives 10.04.
          if (pos == Position.Long)
          {
            sar = sar + af * (hp - sar);
          }
          else
          {
            sar = sar + af * (lp - sar);
          }

          bool reversal = false;
          if (pos == Position.Long)
          {
            // A bar low under the new SAR flips to short: the SAR jumps to the prior high, the low
            // extreme restarts at this bar, and af resets. With sar 10.04 and low 10.0 this flips,
            // and sar becomes 12.
            if (bd.Low < sar)
            {
              pos = Position.Short;
              reversal = true;
              sar = hp;
              lp = bd.Low;
              af = mAcclFactor;
            }
          }
          else
          {
            if (bd.High > sar)
            {
              pos = Position.Long;
              reversal = true;
              sar = lp;
              hp = bd.High;
              af = mAcclFactor;
            }
          }
          if (!reversal)
          {
            if (pos == Position.Long)
            {
              // A new high raises af by one step, capped at the maximum; e.g. 0.02 becomes 0.04.
              if (bd.High > hp)
              {
                hp = bd.High;
                af = af + mAcclFactor;
                af = Math.Min(af, mMaxAcclFactor);
              }
              // A long SAR may not rise above this bar's or the previous bar's low; the short
              // branch keeps it at or above both highs.
              sar = Math.Min(sar, bd.Low);
              sar = Math.Min(sar, prevlow);
            }
            else
            {
              if (bd.Low < lp)
              {
                lp = bd.Low;
                af = af + mAcclFactor;
                af = Math.Min(af, mMaxAcclFactor);

              }
              sar = Math.Max(sar, bd.High);
              sar = Math.Max(sar, prevhigh);
            }
          }

          mData.AddDataPoint(new SARValue(bd.Time, sar, pos, af, hp, lp, i));
        }
      }
      catch (Exception e)
      {
        Tracing.ErrorTrace("ParabolicSAR.ComputeStudy(), Computation failed. {0}", e);
      }
      finally
      {
        mData.EndUpdate();
      }
    }
    public System.Collections.IEnumerator GetEnumerator()
    {
      return mData.GetEnumerator();
    }
    /// <summary>
    /// Builds the shared definition once, exposing only the SAR number as a data field.
    /// </summary>
    static ParabolicSAR()
    {
      DataDef = new DataDefinition("PSAR", typeof(SARValue));
      DataDef.AddDataField(new DataField<SARValue, double>("SAR", (v) => v.SAR, true, "", true, true));
    }
  }
}
