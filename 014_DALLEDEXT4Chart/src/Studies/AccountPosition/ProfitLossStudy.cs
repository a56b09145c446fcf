/*
 * Builds and draws a running profit/loss step series for the charted market from the chart's
 * matched fills, plus the current unrealized P&L. OnRecomputeStudy clears the shared series mData
 * and calls ComputeStudy, which places each match in its bar by trade date and keeps a running
 * total. OnUpdateStudy takes the same full-recompute path. Paint draws a dashed zero line and then
 * a step plot ending at the current bar. GetSummary reads the same series to label the value near
 * a time, adding unrealized P&L at the last point.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart.Studies.AccountPosition
{
    /// <summary>
    /// Displays profit/loss in the charted market over time.
    /// </summary>
    [Study("P&L", "P&L", StudyType.Indicator, StudyCategory.None, Description = "Shows profit/loss in the charted market over time.", Enabled = false)]
    [Configurable("P&L Study", "Displays profit/loss in the market over time.")]
    internal class ProfitLossStudy : AccountPositionStudy, IConfigurable2, IConfigurable
    {
        #region Inner Types

        /// <summary>
        /// Immutable chart point that pairs a bar start time with the running P&amp;L at that bar;
        /// the data field "PL" reads ProfitLoss from it.
        /// </summary>
        private class PositionValue : IDataPointValue
        {
            private readonly DateTime mTime;
            public readonly double ProfitLoss;

            public PositionValue(DateTime time, double pos)
            {
                mTime = time;
                ProfitLoss = pos;
            }

            #region IDataPointValue Members

            public double Value
            {
                get { return ProfitLoss; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// The explicit IDataSourceValue.Value returns the point itself, so items read back
            /// from mData can be cast to PositionValue with "as".
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }

            #endregion
        }

        #endregion

        #region Data Definition

        /// <summary>
        /// Shared by all instances and built once in the static constructor; its single field "PL"
        /// reads ProfitLoss and formats it with no decimals.
        /// </summary>
        private static readonly DataDefinition DataDef;

        static ProfitLossStudy()
        {
            // Chart Data Definition.
            DataDef = new DataDefinition("PL", typeof(PositionValue));
            DataDef.AddDataField(new DataField<PositionValue, double>("PL", (v) => (v.ProfitLoss), true, "{0:F0}", false, true));
        }

        public DataDefinition DataDefinition { get { return DataDef; } }
        public IDataSource Data { get { return mData; } }

        #endregion

        #region Variables

        private Color mRisingColor = Color.LightCoral;
        private Color mFallingColor = Color.DimGray;

        /// <summary>
        /// Per-instance series keyed by bar time; computation fills it, while scaling, painting and
        /// summaries only read it. Recompute and reset clear it.
        /// </summary>
        private DataSeries mData = new DataSeries();

        #endregion

        #region Study Properties

        /// <summary>
        /// Whether to display the summary information for this study or not.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]        
        public bool DisplaySummary { get; set; } = true;

        /// <summary>
        /// Display the profit/loss value.
        /// </summary>
        [PropertyConfig("Display P&L Value", "Display the profit/loss value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]        
        public bool DisplayPLSummary { get; set; } = true;
        #endregion

        #region Initialize Study

        public ProfitLossStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID) : base(chart, interval, market, restoreID)
        {
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// The getter returns StudyName, which falls back to "P&amp;L" when CustomLabel is empty.
        /// Setting an empty label therefore reads back as "P&amp;L".
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("")]
        public string Label
        {
            get { return StudyName; }
            set { CustomLabel = value; }
        }

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            get 
            {
                // Only an exact empty string triggers the default name; any other value, null
                // included, is returned as it stands.
                if (CustomLabel == string.Empty)
                    return "P&L";
                else
                    return CustomLabel; 
            }
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }

        /// <summary>
        /// Builds a symmetric scale with auto-scaling switched off, showing two decimals.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions vo = new ValueScaleOptions();
            vo.BehaviorOptions |= ScaleBehavior.ScaleSymmetric;
            vo.BehaviorOptions &= ~ScaleBehavior.AutoScale;
            ValueScale scale = new ValueScale(Panel, vo);
            scale.Decimals = 2;
            return scale;
        }

        /// <summary>
        /// Ignores the requested time range and returns the value range of the whole series.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            return mData.SeriesValueRange;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            get { return 0; }
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Updates are not incremental; each one clears and rebuilds the whole series through
        /// OnRecomputeStudy.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            RecomputeStudy();
        }

        protected override void OnRecomputeStudy()
        {
            // Clearing first is required because ComputeStudy adds to whatever points already
            // exist, so skipping it would double-count every fill.
            mData.Clear();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        /// <summary>
        /// DateTime.MaxValue asks for the latest point. Example: if the last point is at 10:05 with
        /// 1250 and GetUPL returns 300, asking for 10:05 gives "P&amp;L  1,250   UP&amp;L  300".
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            // With no data, or with the P&L value hidden, the summary shows only the study name.
            if (mData.Count == 0 || !DisplayPLSummary)
                return new Summary(SummaryIcon.Area, StudyName);

            // Find out if time has passed the last position in the account.
            bool atlast = false;
            double upl = 0;
            PositionValue pos = null;

            if (time != DateTime.MaxValue)
                pos = mData.GetNearestItem(time) as PositionValue;
            else
                pos = mData.GetLastItem() as PositionValue;

            PositionValue last = mData.GetLastItem() as PositionValue;

            // Unrealized P&L is fetched and shown only when the chosen point is the last one in
            // the series.
            if (last.Time == pos.Time)
            {
                atlast = true;
                upl = Chart.GetUPL();
            }

            if (!atlast)
                return new Summary(SummaryIcon.Area, String.Format("{0}  {1:N0}", StudyName, pos.ProfitLoss));
            else
                return new Summary(SummaryIcon.Area, String.Format("{0}  {1:N0}   UP&L  {2:N0}", StudyName, pos.ProfitLoss, upl));
        }

        #region IConfigurable Members

        public string ObjectName
        {
            get { return StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        public string Category
        {
            get { return Panel.Category; }
        }

        public IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }
        #endregion

        #region IConfigurable2 Members

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        /// <summary>
        /// The "Display P&amp;L Value" option can be edited only while "Display Summary" is on;
        /// every other property is decided by the base class.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            switch (propertyname)
            {
                case "DisplayPLSummary":
                    return DisplaySummary;
                default:
                    return IsPropertyEnabled(propertyname);                    
            }            
        }
        #endregion

        #endregion

        #region Rendering
        private void DrawChartPlot(PaintArgs p)
        {
            // A buffered repaint clears cached hit areas before drawing.
            if (p.IsBuffered) ClearHitCache();
            // The saved graphics state is restored in the outer finally, so changes made while
            // drawing don't carry over to later painting.
            var savedstate = p.Graphics.Save();

            try
            {
                // The pens are added to this collection so they are disposed when the using block
                // ends, even if drawing throws.
                using (DisposableCollection objs = new DisposableCollection())
                {
                    Color plColor = Color.DarkRed;
                    float penWidth = 2f;
                    Color zeroColor = Color.Black;

                    Color dlineColor = Color.Black;


                    // The cast to int truncates the width, giving a 2-pixel pen.
                    Pen plPen = new Pen(plColor, (int)penWidth);
                    plPen.EndCap = LineCap.Round;
                    objs.Add(plPen);

                    Pen dashpen = new Pen(dlineColor);
                    dashpen.DashStyle = DashStyle.Dash;
                    objs.Add(dashpen);

                    var savedstate2 = p.Graphics.Save();

                    try
                    {
                        // The zero line sits at the pixel for value 0, rounded to a whole pixel.
                        // Its own try block means a failure here is logged and the P&L plot is
                        // still drawn.
                        float zeroLine = (float)Math.Round(p.ValueScale.ValuePosition(0), 0);
                        p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                        p.Graphics.DrawLine(dashpen, p.PlotRect.Left, zeroLine, p.PlotRect.Right, zeroLine);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ProfitLossStudy.DrawChartPlot(), Render error drawing center line. {0}", ex);
                    }
                    finally
                    {
                        p.Graphics.Restore(savedstate2);
                    }

                    // Nothing beyond the zero line is drawn when the visible range is empty or the
                    // series has no points.
                    if (!p.PlotRange.IsEmpty && mData.Count != 0)
                    {
                        // Must round down to current bar interval because there may be uncommited
                        // order fills at the current market time that could fall into the current pre-commit bar.
                        DateTime currentTradeDate = Market.GetCurrentTradeDate();
                        DateTime currentRemoteDate = Market.RemoteTime();

                        DataDefinition datadef = DataDef;
                        // The end time passed to the step plot is the start of the current bar.
                        this.DrawStepPlot(p, plPen, mData, datadef["PL"], p.TimeScale.Args.RoundDownToInterval(currentTradeDate, currentRemoteDate));
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ProfitLossStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(savedstate);
            }
        }
        #endregion

        #region Computation

        /// <summary>
        /// Builds the running total in mData from the chart's matches, then adds unrealized P&amp;L
        /// at the current bar; startpt is not read. EndUpdate in finally closes the batch even
        /// after an error.
        /// </summary>
        private void ComputeStudy(PositionValue startpt)
        {            
            ICollection<Orders.ProfitLoss.ProfitLossValue> matches = Chart.GetMatches();
            BarDataSeries bars = BarData;

            mData.BeginUpdate();
            try
            {
                foreach (Orders.ProfitLoss.ProfitLossValue order in matches)
                {
                    // Get trade date
                    DateTime tradedate = Market.GetTradeDate(order.Time);

                    // Round down, figure out closest bar boundry
                    DateTime bartime = bars.Args.RoundDownToInterval(tradedate, order.Time);

                    // Looks up any point already at this bar time; each fill in the same bar is
                    // added to that bar's total. Example: a bar at 500 plus a +200 fill becomes
                    // 700.
                    PositionValue value = mData[bartime] as PositionValue;
                    if (value != null)
                    {
                        value = new PositionValue(bartime, value.Value + order.Value);
                        mData.AddDataPoint(value);
                    }
                    else
                    {
                        // For a new bar, the last item in the series is treated as the prior
                        // running total. Example: last total 700 plus a -150 fill gives 550.
                        double posvalue = order.Value;
                        // Find last prior known value.
                        PositionValue last = mData.GetLastItem() as PositionValue;
                        if (last != null)
                            posvalue += last.Value;

                        value = new PositionValue(bartime, posvalue);
                    }
                   
                    mData.AddDataPoint(value);
                }

                // Now grab current unrealized and add it to the study.
                double uplvalue = Chart.GetUPL();
                // Unrealized P&L is added only when it is nonzero. It goes at the current bar as
                // the last total plus the unrealized amount, or alone if there are no realized
                // points.
                if (uplvalue != 0)
                {
                    DateTime currentTrade = Market.GetCurrentTradeDate();
                    DateTime currentTime = Market.RemoteTime();

                    DateTime freshBar = bars.Args.RoundDownToInterval(currentTrade, currentTime);
                    PositionValue last= mData.GetLastItem() as PositionValue;
                    if(last == null)
                        mData.AddDataPoint(new PositionValue(freshBar, uplvalue));
                    else
                        mData.AddDataPoint(new PositionValue(freshBar, last.Value + uplvalue));
                }

            }
            catch(Exception ex) 
            { 
                // A failed computation is logged rather than thrown, which leaves whatever points
                // were added before the failure.
                Tracing.ErrorTrace("ProfitLossStudy.ComputeStudy(), Computation failed. {0}", ex); 
            }
            finally { mData.EndUpdate(); }
        }
        #endregion
    }

}
