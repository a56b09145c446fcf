/*
 * Keeps one named comparison series as an ordered list of data points, together with its display
 * settings: legend text, style, point image and plot type. Points are appended through several Add
 * overloads, and each add or clear sets mAggComputed to false. While that flag is false,
 * GetValueRange rebuilds the value span, which covers every value of every point, not only the
 * first.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Data
{
   internal sealed class DataSeries : IEnumerable<DataPoint>
   {
      private string mSeriesName = string.Empty;
      private string mLegendLabel = string.Empty;
      private SeriesStyle mStyle = new SeriesStyle();
      private Image mPointIndicator = null;

      private ComparisonPlotType mSeriesType = ComparisonPlotType.None;

      private List<DataPoint> mDataPoints = new List<DataPoint>();

      /// <summary>
      /// Each add or clear sets this to false so the stored range counts as out of date.
      /// </summary>
      private bool mAggComputed = false;
      private Range<double> mValueRange = Range<double>.Empty;

      #region - construction -
      public DataSeries(string name)
      {
         mSeriesName = name;
      }
      #endregion

      #region - properties -
      public string SeriesName
      {
         get { return mSeriesName; }
         set { mSeriesName = value; }
      }

      public string LegendLabel
      {
         // Falls back to SeriesName when the legend text is null or empty.
         get { return string.IsNullOrEmpty(mLegendLabel) ? SeriesName : mLegendLabel; }
         set { mLegendLabel = value; }
      }

      public SeriesStyle Style
      {
         get { return mStyle; }
         set { mStyle = value; }
      }

      public Image PointIndicator
      {
         get { return mPointIndicator; }
         set { mPointIndicator = value; }
      }

      /// <summary>
      /// the comparison series type for this series (regular, stacked...)
      /// </summary>
      public ComparisonPlotType SeriesType
      {
         get { return mSeriesType; }
         set { mSeriesType = value; }
      }
      #endregion

      #region - data point access -
      public DataPoint this[int i]
      {
         get 
         { 
            // Out-of-range indexes, negative ones included, return DataPoint.Empty instead of
            // throwing. DataModel's stacked range sum relies on this when the series differ in
            // length.
            if(i >= mDataPoints.Count || i < 0)
               return DataPoint.Empty;

            return mDataPoints[i]; 
         }
      }

      public int Count
      {
         get { return mDataPoints.Count; }
      }

      public void Add(DataPoint pt)
      {
         mDataPoints.Add(pt);
         mAggComputed = false;
      }

      /// <summary>
      /// Appends the whole sequence in order; List.AddRange throws if pts is null.
      /// </summary>
      public void Add(IEnumerable<DataPoint> pts)
      {
         mDataPoints.AddRange(pts);
         mAggComputed = false;
      }

      /// <summary>
      /// convenience - adds a datapoint with the given value.
      /// </summary>
      /// <param name="value"></param>
      /// <returns></returns>
      public DataPoint Add(double value)
      {
         DataPoint dp = new DataPoint(value);
         mDataPoints.Add(dp);
         mAggComputed = false;
         return dp;
      }

      /// <summary>
      /// convenience - adds a datapoint with the given value and label.
      /// </summary>
      /// <param name="value"></param>
      /// <returns></returns>
      public DataPoint Add(double value, string label)
      {
         DataPoint dp = new DataPoint(value, label);
         mDataPoints.Add(dp);
         mAggComputed = false;
         return dp;
      }

      /// <summary>
      /// clear the points in this series
      /// </summary>
      public void Clear()
      {
         mDataPoints.Clear();
         mAggComputed = false;
      }
      #endregion

      #region - data computed properties -
      /// <summary>
      /// returns the value thats the range of datapoints in the series
      /// </summary>
      /// <returns></returns>
      public Range<double> GetValueRange()
      {
         // While the flag is false, the range is rebuilt starting from Empty.
         if(!mAggComputed)
         {
            // compute aggregates
            mValueRange = Range<double>.Empty;
            for (int i = 0; i < mDataPoints.Count; i++)
            {
               DataPoint dp = mDataPoints[i];

               // A point holding several values widens the range by each of them; for example, a
               // single point holding 2 and 7 yields 2..7.
               for (int j = 0; j < dp.ValueCount; j++)
               {
                  mValueRange = mValueRange.Expanded(dp[j]);
               }
            }
         }

         return mValueRange;
      }
      #endregion

      #region - IEnumerable<DataPoint> -
      public IEnumerator<DataPoint> GetEnumerator()
      {
         return mDataPoints.GetEnumerator();
      }

      System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
      {
         return mDataPoints.GetEnumerator();
      }
      #endregion
   }
}
