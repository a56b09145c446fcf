/*
 * Holds the ordered list of comparison series for a chart and derives from it the shared values a
 * plot needs. Each added series gets a colour from a fixed palette in rotation. The category count
 * is the length of the longest series, and each category label comes from the first series long
 * enough to have that category. GetValueRange works out the value-axis span for regular, stacked
 * or percent-stacked plotting.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Data
{
   internal sealed class DataModel : IEnumerable<DataSeries>
   {
      /// <summary>
      /// Palette built once in the static constructor: twelve colours, the last three of them pale.
      /// </summary>
      private static SeriesStyle[] DefaultStyles;

      static DataModel()
      {
         List<SeriesStyle> stylelist = new List<SeriesStyle>();
         SeriesStyle style = new SeriesStyle(Color.Blue);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Green);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Red);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Orange);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Purple);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Pink);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Brown);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Gold);
         stylelist.Add(style);

         style = new SeriesStyle(Color.Black);
         stylelist.Add(style);
         // Pale colors
         style = new SeriesStyle(Color.LightBlue);
         stylelist.Add(style);

         style = new SeriesStyle(Color.LightGreen);
         stylelist.Add(style);

         style = new SeriesStyle(Color.LightGoldenrodYellow);
         stylelist.Add(style);

         DefaultStyles = stylelist.ToArray();
      }

      private List<SeriesStyle> mStyles = new List<SeriesStyle>();
      private List<DataSeries> mSeries = new List<DataSeries>();

      #region - construction -
      public DataModel()
      {
      }
      #endregion

      public int SeriesCount
      {
         get { return mSeries.Count; }
      }

      public DataSeries this[int i]
      {
         get { return mSeries[i]; }
      }

      public DataPoint this[int iser, int icat]
      {
         get
         {
            if(iser >= 0 && iser < mSeries.Count)
            {
               DataSeries ds = mSeries[iser];

               if(icat >= 0 || icat < ds.Count)
                  return ds[icat];
            }

            return DataPoint.Empty;
         }
      }

      #region - series management -

      public void Clear()
      {
         mSeries.Clear();
      }

      /// <summary>
      /// The style index is taken after the add, so the first series gets index 0 (Blue). With 12
      /// palette entries, the 13th series wraps to 12 % 12 = 0 and is Blue again. Clear empties the
      /// list, so numbering restarts at Blue afterwards.
      /// </summary>
      public void Add(DataSeries series)
      {
         mSeries.Add(series);
         series.Style = DataModel.DefaultStyles[(mSeries.Count - 1) % DataModel.DefaultStyles.Length];
      }

      public IList<DataSeries> Series
      {
         get { return mSeries; }
      }

      #endregion

      /// <summary>
      /// Number of categories to lay out: the count of the longest series, or 0 when there are no
      /// series.
      /// </summary>
      public int CategoryRange
      {
         get
         {
            int catrange = 0;

            for(int i = 0; i < mSeries.Count; i++)
            {
               catrange = Math.Max(catrange, mSeries[i].Count);
            }

            return catrange;
         }
      }

      /// <summary>
      /// gets the category label.
      /// </summary>
      /// <param name="icat"></param>
      /// <returns></returns>
      public string GetCategoryLabel(int icat)
      {
         // With no series at all, the label is just the category number, for example "3" for icat
         // 3.
         if(mSeries.Count == 0)
            return string.Format("{0}", icat);

         // Series are checked in order, and the first one long enough to hold icat supplies the
         // label, whatever that label is.
         for (int i = 0; i < mSeries.Count; i++)
         {
            if (mSeries[i].Count > icat)
               return mSeries[i][icat].Label;
         }

         return string.Empty;
      }

      #region - value range -
      public Range<double> GetValueRange(ComparisonSeriesPlotType plottype)
      {
         Range<double> valrange = Range<double>.Empty;

         if (plottype == ComparisonSeriesPlotType.Regular)
         {
            for (int i = 0; i < mSeries.Count; i++)
            {
               valrange = valrange.Expanded(mSeries[i].GetValueRange());
            }
         }
         else if(plottype == ComparisonSeriesPlotType.Stacked)
         {
            // Stacked plots grow upward with positive values and downward with negative ones, so
            // each category sums positives and negatives separately. Example: values 3, -2 and 5
            // give sum1 = 8 and sum2 = -2, and the range is widened to cover -2..8. Series shorter
            // than the category return DataPoint.Empty through the DataSeries indexer and are
            // skipped.
            for (int i = 0; i < this.CategoryRange; i++)
            {
               double sum1 = 0;
               double sum2 = 0;

               for (int iser = 0; iser < mSeries.Count; iser++)
               {
                  DataPoint p = mSeries[iser][i];

                  if(!p.IsEmpty)
                  {
                     if (p.Value >= 0.0)
                        sum1 += p.Value;
                     else
                        sum2 += p.Value;
                  }
               }

               valrange = valrange.Expanded(new Range<double>(sum2, sum1));
            }
         }
         else if (plottype == ComparisonSeriesPlotType.PercentStacked)
         {
            // Percent stacks always span 0 to 100, whatever the data.
            valrange = new Range<double>(0, 100);
         }

         // Any other plot type leaves the range at Range.Empty.
         return valrange;
      }
      #endregion

      #region - IEnumerable<DataSeries> -
      public IEnumerator<DataSeries> GetEnumerator()
      {
         return mSeries.GetEnumerator();
      }

      System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
      {
         return mSeries.GetEnumerator();
      }
      #endregion
   }
}
