/*
 * A chart drawing tool that spans two time anchors, gathers price and volume statistics over the
 * bars between them, and paints a tinted box from the range high to the range low with a stacked
 * column of text values beside it. The statistics and their formatted text lines are cached
 * together in mInfoData, which ComputeInfoValues rebuilds. Any move, handle drag or change to a
 * value-display setting sets that cache to null, so the next paint or update recomputes it.
 * Painting registers the box and its two vertical edges as hit regions and edge handles, which
 * HitTest, GetCursor and OnMoveHandle then use to let the user widen or narrow the time span.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Configuration;


namespace DALLEDEX.T4Chart.UserObjects
{
    [Configurable("Info Box", "Displays info on a slice of the chart.", UserDefaults = true)]
    class InfoBox : UserObject, IConfigurable
    {
        private Color mColor = Color.CornflowerBlue;
        private Int32 mFillOpacity = 10;
        private Int32 mBorderThickness = 1;
        private InfoBoxValueDisplay mDisplayWhen = InfoBoxValueDisplay.Always;
        private Boolean mDisplayBarCount = true;
        private Boolean mDisplayOpenValue = true;
        private Boolean mDisplayHighValue = true;
        private Boolean mDisplayLowValue = true;
        private Boolean mDisplayCloseValue = true;
        private Boolean mDisplayVolumeValue = true;
        /// <summary>
        /// Cached statistics for the current span, where null means stale. OnPaint recomputes when
        /// it is null, and its Summaries list is built once per instance and reused on later
        /// paints.
        /// </summary>
        private InfoData mInfoData = null;


        /// <summary>
        /// This enum defines when the open/high/low/close/volume values are displayed.
        /// </summary>
        public enum InfoBoxValueDisplay
        {
            [Description("Always")] Always,
            [Description("On Hover")] OnHover
        }


        /// <summary>
        /// This enum defines where to position the summary display for the InfoBox.
        /// </summary>
        public enum InfoSummaryPosition
        {
            [Description("Automatic")] Automatic,
            [Description("Top Left")] TopLeft,
            [Description("Top Right")] TopRight,
            [Description("Bottom Left")] BottomLeft,
            [Description("Bottom Right")] BottomRight
        }


        /// <summary>
        /// Gets/sets where the info summary is displayed.
        /// </summary>
        [PropertyConfig("Position", "Where to display the info values.", CustomGroup = "Value Display")]
        [DefaultValue(InfoSummaryPosition.Automatic)]
        [DefaultOverridable(true)]
        public InfoSummaryPosition SummaryPosition { get; set; } = InfoSummaryPosition.Automatic;


        /// <summary>
        /// Constructor for serialization
        /// </summary>
        public InfoBox()
        {
        }


        /// <summary>
        /// Constructs a new info box object
        /// </summary>
        public InfoBox(ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active)
            : base(panel, market, points, active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
            // Computes statistics right away so the first paint already has a high and low. When
            // active, the base is given a handle with id 2, which OnMoveHandle maps to Points[1].
            ComputeInfoValues();
        }


        public string ObjectName
        {
            get { return "InfoBox"; }
        }


        #region IConfigurable interface
        string IConfigurable.ObjectId
        {
            get { return Guid.ToString(); }
        }


        public string Category
        {
            get { return "UserObject"; }
        }


        public bool FilterProperty(string propertyname)
        {
            return false;
        }


        public bool IsEnabled(string propertyname)
        {
            return true;
        }
        #endregion


        /// <summary>
        /// Gets the object type
        /// </summary>
        public override ChartTool Type
        {
            get { return ChartTool.InfoBox; }
        }


        /// <summary>
        /// Paints the info box
        /// </summary>
        protected override void OnPaint(PaintArgs p)
        {
            // While IsComplete is false the statistics are recomputed on every paint, so the box
            // follows the anchors as they change.
            if (mInfoData == null || !this.IsComplete)
            {
                ComputeInfoValues();
            }

            var xscale = Chart.GetTimeScale();
            // Half a bar interval, used to pad the box outward so the end bars are fully enclosed.
            // For an interval of 10 pixels the box grows 5 pixels on each side, and the same pad
            // is applied above the high and below the low.
            var xoffset = (Int32) (xscale.IntervalSize/2);
            var pt1 = Points[0];
            var pt2 = Points[1];
            // Orders the anchors by time so topleft is always the earlier one, whichever anchor
            // was placed first.
            if (pt1.Time > pt2.Time)
            {
                pt1 = Points[1];
                pt2 = Points[0];
            }
            var topleft = GetAnchorPointPosition(pt1);
            var btmright = GetAnchorPointPosition(pt2);
            topleft.X -= xoffset;
            btmright.X += xoffset;
            // With statistics, the vertical extent follows the range's high and low prices rather
            // than the anchors' own prices. Without them (no bars in the range, or a failed
            // compute) the anchor prices set the top and bottom.
            if ((mInfoData != null) && mInfoData.High.HasValue && mInfoData.Low.HasValue)
            {
                topleft.Y = (int)p.ValueScale.ValuePosition(mInfoData.High.Value) - xoffset;
                btmright.Y = (int)p.ValueScale.ValuePosition(mInfoData.Low.Value) + xoffset;
            }
            var rect = new RectangleF(topleft.X, topleft.Y, btmright.X - topleft.X, btmright.Y - topleft.Y);

            // Nothing is drawn or registered when the box lies fully outside the plot, so an
            // off-screen box cannot be hit or dragged.
            if (rect.IntersectsWith(Rectangle.Round(p.PlotRect)))
            {
                var lcolor = mColor;
                // Converts the 0 to 100 opacity to an alpha byte. The default of 10 gives 255 ×
                // 0.10 = 25.5, which rounds away from zero to 26.
                var bgcolor = Color.FromArgb((Int32) Math.Round(255*(mFillOpacity/100.0), MidpointRounding.AwayFromZero),
                                             lcolor);
                var pen = p.GC.GetPen(lcolor, mBorderThickness);
                var fill = p.GC.GetBrush(bgcolor);

                p.Graphics.FillRectangle(fill, rect);
                p.Graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);

                // The whole rectangle is a hit region, so clicking anywhere inside selects the
                // box, not just its border.
                RegisterObjectRegion(new RectFRegion(rect));


                // Add an object to mark the bar count/points:
                var pt3 = new PointF(topleft.X, topleft.Y);
                var pt4 = new PointF(topleft.X, btmright.Y);
                // The left and right edges become line handles; OnMoveHandle moves Points[0] for id
                // 1 and Points[1] for id 2, so each edge takes the id of the anchor it stands for.
                IObjectHandle ohc = new ObjectHandleLine(topleft.X, topleft.Y, topleft.X, btmright.Y, Points[0].Time > Points[1].Time ? 2 : 1);
                RegisterObjectHandle(ohc);
                RegisterObjectRegion(new LineFRegion(pt3, pt4));

                pt3 = new PointF(btmright.X, topleft.Y);
                pt4 = new PointF(btmright.X, btmright.Y);
                IObjectHandle ohc2 = new ObjectHandleLine(btmright.X, topleft.Y, btmright.X, btmright.Y, Points[0].Time > Points[1].Time ? 1 : 2);
                RegisterObjectHandle(ohc2);
                RegisterObjectRegion(new LineFRegion(pt3, pt4));


                // Now set the summaries displayed:
                if ((mInfoData != null) && (mInfoData.Summaries == null))
                {
                    mInfoData.Summaries = new List<Studies.Summary>();

                    if (mInfoData != null && BarCount)
                    {
                        // Shows "Bars: n" when the bars found equal the count implied by the pixel
                        // width, and "Bars: found/expected" otherwise. For example, ActualPoints 5
                        // and PointsBySize 6 give "Bars: 5/6".
                        if (mInfoData.ActualPoints == mInfoData.PointsBySize)
                        {
                            var barsummary = new Studies.Summary(SummaryIcon.None,
                                                                 $"Bars: {mInfoData.ActualPoints}", mColor);
                            mInfoData.Summaries.Add(barsummary);
                        }
                        else
                        {
                            var barsize = new Studies.Summary(SummaryIcon.None,
                                                              $"Bars: {mInfoData.ActualPoints}/{mInfoData.PointsBySize}",
                                                              mColor);
                            mInfoData.Summaries.Add(barsize);
                        }
                    }
                    // Each price line appears only when its setting is on and the range produced
                    // that price. A range with no bars leaves Open, High, Low and Close null, so
                    // only the bar count and volume lines can appear.
                    if (mInfoData != null && OpenValue && mInfoData.Open.HasValue)
                    {
                        // Prices go through the chart's formatter for this box's market, so each
                        // value is shown in that market's price format.
                        var openprice = Panel.Chart.GetFormattedPrice(Market, mInfoData.Open.Value);
                        var opensummary = new Studies.Summary(SummaryIcon.None, $"O: {openprice}", mColor);
                        mInfoData.Summaries.Add(opensummary);
                    }
                    if (mInfoData != null && HighValue && mInfoData.High.HasValue)
                    {
                        var highprice = Panel.Chart.GetFormattedPrice(Market, mInfoData.High.Value);
                        var highsummary = new Studies.Summary(SummaryIcon.None, $"H: {highprice}", mColor);
                        mInfoData.Summaries.Add(highsummary);
                    }
                    if (mInfoData != null && LowValue && mInfoData.Low.HasValue)
                    {
                        var lowprice = Panel.Chart.GetFormattedPrice(Market, mInfoData.Low.Value);
                        var lowsummary = new Studies.Summary(SummaryIcon.None, $"L: {lowprice}", mColor);
                        mInfoData.Summaries.Add(lowsummary);
                    }
                    if (mInfoData != null && CloseValue && mInfoData.Close.HasValue)
                    {
                        var closeprice = Panel.Chart.GetFormattedPrice(Market, mInfoData.Close.Value);
                        var closesummary = new Studies.Summary(SummaryIcon.None, $"C: {closeprice}", mColor);
                        mInfoData.Summaries.Add(closesummary);
                    }
                    // Volume has no HasValue check because it is a plain integer that starts at
                    // zero, so an empty range shows "V: 0".
                    if (mInfoData != null && TradedVolumeValue)
                    {
                        var volsummary = new Studies.Summary(SummaryIcon.None, $"V: {mInfoData.Volume}", mColor);
                        mInfoData.Summaries.Add(volsummary);
                    }
                }

                if (mInfoData != null && mInfoData.Summaries != null && mInfoData.Summaries.Count > 0)
                {
                    float summaryx = rect.X;
                    float summaryy = rect.Y;
                    var textalign = Studies.Summary.TextAlignment.Right;

                    var textcolor = new SolidBrush(Chart.ChartProperties.PlotForegroundColor);
                    var font = p.GC.GetFont(Chart.ChartProperties.Theme.ChartContentFontFamily,
                                            Chart.ChartProperties.Theme.ChartContentFontSize,
                                            Chart.ChartProperties.Theme.ChartContentFontStyle);

                    // Total height of the text column, where each line takes the font height plus
                    // 2. Six lines at a 12-pixel font give 6 × 14 = 84. linesize (three quarters
                    // of a font height, 9 at that font) is the gap between box and column that the
                    // connector line spans.
                    float height = (mInfoData.Summaries.Count*(font.Height + 2f));
                    var linesize = font.Height*0.75f;
                    float xSpace = 2f;

                    // A fixed position is used as is. Automatic starts from TopLeft and is then
                    // replaced below based on where the box sits.
                    var pos = SummaryPosition == InfoSummaryPosition.Automatic
                                  ? InfoSummaryPosition.TopLeft
                                  : SummaryPosition;
                    // Compares the box centre to the plot centre and puts the text on the opposite
                    // side. A box left of centre gets text on the right, and a box in the upper
                    // half gets text below. For example, a box in the lower-right quarter gets
                    // TopLeft.
                    if (SummaryPosition == InfoSummaryPosition.Automatic)
                    {
                        // The goal here is to place the values in an area on the chart
                        // which are not obscured by the info box:
                        var objx = rect.X + rect.Width/2f;
                        var cpx = p.PlotRect.X + p.PlotRect.Width/2f;

                        var objy = rect.Top + rect.Height/2f;
                        var cpy = p.PlotRect.Top + p.PlotRect.Height/2f;

                        var isabove = false;
                        var isright = false;
                        if (objx < cpx)
                        {
                            isright = true;
                        }
                        if (objy < cpy)
                        {
                            isabove = true;
                        }
                        if (!isabove && !isright)
                        {
                            pos = InfoSummaryPosition.TopLeft;
                        }
                        else if (!isabove && isright)
                        {
                            pos = InfoSummaryPosition.TopRight;
                        }
                        else if (isabove && !isright)
                        {
                            pos = InfoSummaryPosition.BottomLeft;
                        }
                        else if (isabove && isright)
                        {
                            pos = InfoSummaryPosition.BottomRight;
                        }
                    }
                    switch (pos)
                    {
                        case InfoSummaryPosition.TopLeft:
                            // Left placements start 200 pixels (the width of each text cell) plus
                            // the 2-pixel gap left of the box, and are right-aligned so the text
                            // ends beside the box edge.
                            summaryx = rect.X - 200f - xSpace;
                            // Top placements sit one column height plus linesize above the box,
                            // clamped so the column never starts above the plot top. The vertical
                            // line joins the text column to the box corner.
                            summaryy = Math.Max(p.PlotRect.Y, rect.Y - height - linesize);
                            textalign = Studies.Summary.TextAlignment.Right;
                            p.Graphics.DrawLine(pen,
                                                rect.X, rect.Top - height - linesize,
                                                rect.X, rect.Top);
                            break;
                        case InfoSummaryPosition.TopRight:
                            summaryx = rect.Right + xSpace;
                            summaryy = Math.Max(p.PlotRect.Y, rect.Y - height - linesize);
                            textalign = Studies.Summary.TextAlignment.Left;
                            p.Graphics.DrawLine(pen,
                                                rect.Right, rect.Top - height - linesize,
                                                rect.Right, rect.Top);
                            break;
                        case InfoSummaryPosition.BottomLeft:
                            summaryx = rect.X - 200f - xSpace;
                            // Bottom placements start linesize below the box, but are pulled up so
                            // the column's bottom stays at least linesize above the plot bottom.
                            summaryy = Math.Min(p.PlotRect.Bottom - height - linesize, rect.Bottom + linesize);
                            textalign = Studies.Summary.TextAlignment.Right;
                            p.Graphics.DrawLine(pen,
                                                rect.X, rect.Bottom,
                                                rect.X, rect.Bottom + height + linesize);
                            break;
                        case InfoSummaryPosition.BottomRight:
                            summaryx = rect.Right + xSpace;
                            summaryy = Math.Min(p.PlotRect.Bottom - height - linesize, rect.Bottom + linesize);
                            textalign = Studies.Summary.TextAlignment.Left;
                            p.Graphics.DrawLine(pen,
                                                rect.Right, rect.Bottom,
                                                rect.Right, rect.Bottom + height + linesize);
                            break;
                        default:
                            break;
                    }

                    // Lines are stacked downward, each in a cell 200 wide and one font height plus
                    // 2 tall. Each line advances by the height that Summary.Paint reports rather
                    // than by the fixed cell height.
                    foreach (var summary in mInfoData.Summaries)
                    {
                        summary.TextAlign = textalign;

                        var summaryrect = new RectangleF(summaryx, summaryy, 200f, font.Height + 2f);
                        var summarysize = summary.Paint(p.Graphics, summaryrect,
                                         textcolor,
                                         font,
                                         p.DisplayProperties.ClassicTheme);
                        summaryy += summarysize.Height;
                    }
                }
            }
        }


        /// <summary>
        /// Apply changes to the object when data is reloaded or updated if necessary.
        /// </summary>
        protected override void OnUpdate()
        {
            // Keeps the cache only when it holds a finished range, meaning Open is set and no bar
            // was live. A range with a live bar, or one that found no bars, is recomputed on every
            // update so it picks up new data.
            if (mInfoData == null || (mInfoData.IsLive == false && mInfoData.Open.HasValue) == false)
            {
                mInfoData = null;
                ComputeInfoValues();
            }
        }


        /// <summary>
        /// This doesn't really make sense for an info box so return Infinity.
        /// </summary>
        public override TimeRange TimeRange
        {
            get { return TimeRange.Infinite; }
        }


        /// <summary>
        /// Performs a hit-test with the given point, returning true if the mouse
        /// is on top of the user object.
        /// </summary>
        public override bool HitTest(int x, int y)
        {
            // True inside any registered region (the box rectangle or its edges) or on a
            // registered handle. Both are registered during OnPaint.
            return PointOnObject(x, y) || PointOnHandle(x, y);
        }


        /// <summary>
        /// Returns the right mouse cursor for the given point (in screen coordinates).
        /// </summary>
        public override Cursor GetCursor(int x, int y)
        {
            // The edge handles registered in OnPaint resize the box sideways, so a horizontal
            // resize cursor is returned over a handle.
            if (OnHandle(x, y))
            {
                return Cursors.SizeWE;
            }
            return null;
        }


        /// <summary>
        /// Gets/sets the color for drawing the infobox.
        /// </summary>
        [PropertyConfig("InfoBox Color", "The color to draw the info box.")]
        [DefaultValue(typeof (Color), "CornflowerBlue")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mColor; }
            set { mColor = value; }
        }


        /// <summary>
        /// Gets/sets the fill opacity of the info box.
        /// </summary>
        [PropertyConfig("Fill Opacity", "How opaque the interior of the info box is to be filled.", MinValue = 0,
            MaxValue = 100)]
        [DefaultValue(10)]
        [DefaultOverridable(true)]
        public Int32 FillOpacity
        {
            get { return mFillOpacity; }
            set { mFillOpacity = value; }
        }


        /// <summary>
        /// Gets/sets thickness of the info box border.
        /// </summary>
        [PropertyConfig("Border Thickness", "The thickness of the border.", MinValue = 0, MaxValue = 5)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public Int32 Thickness
        {
            get { return mBorderThickness; }
            set { mBorderThickness = value; }
        }


        [PropertyConfig("Info Display", "When to display the info values.", CustomGroup = "Value Display")]
        [DefaultValue(InfoBoxValueDisplay.Always)]
        [DefaultOverridable(true)]
        public InfoBoxValueDisplay DisplayWhen
        {
            get { return mDisplayWhen; }
            set
            {
                // Clearing the cache makes the next paint recompute the statistics and rebuild the
                // text lines. The same reset in each setter below is what makes a toggled line
                // appear or vanish.
                mInfoData = null;
                mDisplayWhen = value;
            }
        }


        /// <summary>
        /// Display the bar count value 
        /// </summary>
        [PropertyConfig("Bar Count", "Display the number bars included in the box.",
            CustomGroup = "Value Display")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public Boolean BarCount
        {
            get { return mDisplayBarCount; }
            set
            {
                mInfoData = null;
                mDisplayBarCount = value;
            }
        }


        /// <summary>
        /// Display the Open values.
        /// </summary>
        [PropertyConfig("Open", "Display the Open price value.",
            CustomGroup = "Value Display")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public Boolean OpenValue
        {
            get { return mDisplayOpenValue; }
            set
            {
                mInfoData = null;
                mDisplayOpenValue = value;
            }
        }


        /// <summary>
        /// Display the High values.
        /// </summary>
        [PropertyConfig("High", "Display the High price value.",
            CustomGroup = "Value Display")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public Boolean HighValue
        {
            get { return mDisplayHighValue; }
            set
            {
                mInfoData = null;
                mDisplayHighValue = value;
            }
        }


        /// <summary>
        /// Display the Low values.
        /// </summary>
        [PropertyConfig("Low", "Display the Low price value.",
            CustomGroup = "Value Display")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public Boolean LowValue
        {
            get { return mDisplayLowValue; }
            set
            {
                mInfoData = null;
                mDisplayLowValue = value;
            }
        }


        /// <summary>
        /// Display the Close values.
        /// </summary>
        [PropertyConfig("Close", "Display the Close price value.",
            CustomGroup = "Value Display")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public Boolean CloseValue
        {
            get { return mDisplayCloseValue; }
            set
            {
                mInfoData = null;
                mDisplayCloseValue = value;
            }
        }


        /// <summary>
        /// Display the Traded Volume values.
        /// </summary>
        [PropertyConfig("Traded Volume", "Display the traded volume value.",
            CustomGroup = "Value Display")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public Boolean TradedVolumeValue
        {
            get { return mDisplayVolumeValue; }
            set
            {
                mInfoData = null;
                mDisplayVolumeValue = value;
            }
        }


        protected override void OnMoveObject(AnchorPoint[] startpoints, Int32 dx, Int32 dy)
        {
            // Moving the whole box shifts its time span, so the cached statistics no longer apply.
            base.OnMoveObject(startpoints, dx, dy);
            mInfoData = null;
        }


        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            // Ids 1 and 2 come from the edge handles registered in OnPaint and from the creation
            // handle. The new pixel position is converted to an anchor and replaces that one
            // point. Id 10 leaves both anchors unchanged but still clears the cache.
            var hId = (Int32) handle.Id();
            var pt = GetPositionAnchorPoint(newpos.X, newpos.Y);
            switch (hId)
            {
                case 1:
                    Points[0] = pt;
                    break;
                case 2:
                    Points[1] = pt;
                    break;
                case 10:
                    break;
            }

            mInfoData = null;
        }

        
        /// <summary>
        /// Performs the computation of the range stats.
        /// </summary>
        private void ComputeInfoValues()
        {
            // Cleared first so an early return or a failed compute leaves no stale figures.
            // OnPaint then falls back to the anchor prices and shows no text.
            mInfoData = null;

            if (Panel == null)
            {
                return;
            }

            try
            {
                var args = Panel.Chart.DataLoadArgs;
                // A box on the secondary market reads bars loaded with the secondary study's load
                // arguments, when that study exists.
                if (Market == StudyMarket.Secondary &&
                    Panel.SecondaryStudy != null)
                {
                    args = Panel.SecondaryStudy.BarData.Args;
                }

                var vr = new TimeRange(Points[0].Time, Points[1].Time).Normalized();
                var bardata = Panel.Chart.GetBarData(Market, args);

                var stats = new InfoData();

                // Get the number of bars
                var tscale = Chart.GetTimeScale();
                var xpos1 = tscale.GetTimePosition(Points[0].Time);
                var xpos2 = tscale.GetTimePosition(Points[1].Time);
                var xrange = Math.Abs(xpos2 - xpos1);
                // Expected bar count from pixel width, counting both end bars. Spanning 50 pixels
                // at a 10-pixel interval gives ceil(5) + 1 = 6, and 55 pixels gives ceil(5.5) + 1
                // = 7.
                stats.PointsBySize = (Int32) Math.Ceiling(xrange/tscale.IntervalSize) + 1;

                stats.ObjectRange = new TimeRange(Points[0].Time, Points[1].Time);
                // Folds each bar in the span into running totals. Open keeps the first bar's
                // value, High and Low are seeded by the first bar and then widened, and Close ends
                // as the last bar's value. The volume and trade fields are accumulated, and IsLive
                // becomes true if any bar is live.
                foreach (var dp in bardata.PointsBetween(vr, RangeType.ExactOverlap))
                {
                    stats.Open = stats.Open ?? dp.Open;
                    stats.High = Math.Max(stats.High ?? dp.High, dp.High);
                    stats.Low = Math.Min(stats.Low ?? dp.Low, dp.Low);
                    stats.Close = dp.Close;
                    stats.Volume = stats.Volume + dp.Volume;
                    stats.VolumeAtBid = stats.VolumeAtBid + dp.VolumeAtBid;
                    stats.VolumeAtOffer = stats.VolumeAtOffer + dp.VolumeAtOffer;
                    stats.Trades = stats.Trades + dp.Volume;
                    stats.TradesAtBid = stats.TradesAtBid + dp.TradesAtBid;
                    stats.TradesAtOffer = stats.TradesAtOffer + dp.TradesAtOffer;

                    stats.ActualPoints++;
                    stats.IsLive |= dp.IsLive;

                    // BarRange starts as the first bar's time and is widened with Expanded for
                    // each later bar, while ObjectRange keeps the raw anchor times.
                    stats.BarRange = stats.BarRange != null
                                         ? stats.BarRange.Expanded(dp.Time)
                                         : new TimeRange(dp.Time);
                }
                mInfoData = stats;
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed. mInfoData stays null, so painting continues
                // without statistics.
                Tracing.ErrorTrace("InfoBox.Compute(), Compute failed: {0}", ex);
            }
        }


        /// <summary>
        /// Holds one span's results plus the text lines built from them. A fresh instance per
        /// compute means the lines are rebuilt whenever the statistics are.
        /// </summary>
        private class InfoData
        {
            public Int32 PointsBySize;
            public Int32 ActualPoints;
            public Double? Open;
            public Double? High;
            public Double? Low;
            public Double? Close;
            public Int32 Volume;
            public Int32 VolumeAtBid;
            public Int32 VolumeAtOffer;
            public Int32 Trades;
            public Int32 TradesAtBid;
            public Int32 TradesAtOffer;
            public Boolean IsLive;
            public TimeRange ObjectRange;
            public TimeRange BarRange;
            public List<Studies.Summary> Summaries = null;
        }
    }
}
