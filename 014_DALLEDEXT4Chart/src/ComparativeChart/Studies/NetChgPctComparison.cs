/*
 * Plots percent net change for a set of markets on a comparison chart. OnUpdateData clears the
 * chart's DataModel and rebuilds it from Markets according to Panel.ComparisonType. Current mode
 * gives one series with a point per market. The historical modes give one series per market with a
 * point per history interval, each measured against an earlier settlement from that market's bar
 * data. OnReComputeData just reruns the update, and GetMinHistoricalIntervals tells the panel how
 * much history each mode needs.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;

using DALLEDEX.T4Chart.ComparativeChart.Chart.Data;
using DataPoint = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataPoint;
using DataSeries = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataSeries;


namespace DALLEDEX.T4Chart.ComparativeChart.Studies
{
    [Comparison("PctNetChg", 0, "% Net Chg", "Compares % Net Change of multiple markets.", false)]
    class NetChgPctComparison : Comparison
    {
        public NetChgPctComparison(ChartPanel panel, ChartPlot chart)
            : base(panel, chart)
        {
          
        }

        protected override void OnInitChart()
        {
            ChartOptions options = Chart.ChartOptions;
            // The |= adds the symmetric behavior while keeping any scale flags already set.
            options.ValueAxis.ScaleOptions.BehaviorOptions |= ValueScaleOptions.ScaleBehavior.ScaleSymmetric;
            options.ValueAxis.LabelFormatSpec = "{0:N2}";
            Chart.ValueScaleRangeLocked = false;
        }

        protected override void OnReComputeData()
        {
            OnUpdateData();
        }

        protected override void OnUpdateData()
        {
            DataModel data = Chart.DataModel;
            data.Clear();

            // With no markets the model is left empty after the Clear above.
            if (Markets == null || Markets.Count == 0)
                return;
         
            
            if (Panel.ComparisonType == ComparisonType.Current)
            {
     
                DataSeries series = null;

                if (data.SeriesCount != 1 ||
                    data.Series[0].SeriesName != "Net Chg %")
                {
                    data.Clear();
                    series = new DataSeries("Net Chg %");
                    data.Add(series);
                }
                else
                {
                    series = data.Series[0];
                }

                series.Clear();

                foreach (IMarket market in Markets)
                {
                    // A market without a value is plotted as 0, so each market still gets one
                    // point; for three markets where only the second lacks a value, the points
                    // might be 1.2, 0, -0.5.
                    double val = (market.NetChangePercent.HasValue) ? market.NetChangePercent.Value : 0;

                    series.Add(val, market.Description);
                }
                // The range is locked only after the series has been filled.
                Chart.ValueScaleRangeLocked = true;

              
            }
            else if (Panel.ComparisonType == ComparisonType.HistBars || Panel.ComparisonType == ComparisonType.HistLine)
            {
           

                int n = Panel.GlobalChartOptions.HistoryDepth;
                // Every market's series gets one entry per time in t, either a value or
                // DataPoint.Empty, so the series stay aligned across markets.
                List<DateTime> t = GetHistoryTimeIntervals();

               

                foreach (IMarket market in Markets)
                {
                    BarDataSeries barData = Panel.GetBarData(market);

                    DataSeries series = new DataSeries(market.Description);
                    data.Add(series);

                    for (int i = 0; i < t.Count; i++)
                    {
                        IBarDataPoint dp = barData[t[i]];
                        if (dp != null)
                        {
                            // The reference price is the settlement that GetClosestSmallerItem
                            // returns for the bar's time; if none is found, an empty point keeps
                            // the slot.
                            Settlement dayStart = barData.Settlements.GetClosestSmallerItem(dp.Time);
                            if (dayStart == null)
                            {
                                series.Add(DataPoint.Empty);
                                continue;
                            }

                            double dollarChg = dp.Close - dayStart.Price;
                            // Close 102.5 against settlement 100 gives 2.5 and 2.5%. Dividing by
                            // the absolute price keeps the sign of the move: settlement -50 and
                            // close -45 gives +10%.
                            double pctChg = dollarChg / (Math.Abs(dayStart.Price)) * 100;
                            series.Add(pctChg, Panel.Args.FormatTime(t[i], DataLoadArgs.IntervalFormatType.Long));
                        }
                        else
                        {
                            series.Add(DataPoint.Empty);
                        }
                    }
                }
            }
        }



        /// <summary>
        /// Current mode needs no history, while both historical modes need HistoryDepth intervals;
        /// any other type falls through to 0.
        /// </summary>
        public override int GetMinHistoricalIntervals()
        {
            switch (Panel.ComparisonType)
            {
                case ComparisonType.Current:
                    return 0;
                case ComparisonType.HistBars:
                    return Panel.GlobalChartOptions.HistoryDepth;
                case ComparisonType.HistLine:
                    return Panel.GlobalChartOptions.HistoryDepth;
            }

            return 0;

        }

        public override string GetFormattedValue(double value)
        {
            // Only non-negative values get an explicit plus sign, since N2 already prints the
            // minus: 2.5 gives "+2.50%", -1.234 gives "-1.23%", and 0 gives "+0.00%".
            return string.Format("{0}{1:N2}%", (value >= 0) ? "+" : "", value);
        }
    }
}
