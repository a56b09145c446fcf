/*
 * Carries what a study summary needs: time, market, chart settings and data.
 */
using System;

namespace DALLEDEX.Plugin.Chart
{
   public interface ISummaryArgs
   {
      DateTime TrackTime { get; }
      IMarket Market { get; }
      IChartDataArgs ChartDataArgs { get; }
      DataSeries DataSnapshot { get; }
   }
}
