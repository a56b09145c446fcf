/*
 * Draws a formula-defined indicator in its own panel. The plot list and study settings come from
 * the interpreter on the inherited CUS object. CreateValueScale builds or reuses a value scale,
 * keeps it in mValueScale, and applies any fixed range or decimals the script sets.
 * GetScaleValueRange reads those same settings again on every call, so script changes reach the
 * existing scale; with no fixed range, it scans the visible points for the minimum and maximum.
 * Paint hands off to DrawChartPlot, which draws each plot config with the base-class helper for
 * its plot type, then restores the graphics state and logs any failure instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Scripting;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Represents a chart presentation of a customized study.
    /// </summary>
    [Study("CUSind", "Custom Indicator", StudyType.Indicator,
        StudyCategory.None,
        Description = "A custom overlay study that is computed according to a user-defined formula.",
        Enabled = true)]
    [Configurable("Custom Indicator Study")]
    internal class CustomIndicator : CustomStudy, IConfigurableEx, IConfigurable2, IConfigurable
    {
        #region Private Fields
        /// <summary>
        /// Scale cached by CreateValueScale and reused on later calls. It stays null until
        /// CreateValueScale runs, and until then GetScaleValueRange skips all scale updates and
        /// only computes a range.
        /// </summary>
        private ValueScale mValueScale = null;
        #endregion

        #region Constructors

        /// <summary>
        /// Constructs an instance on the specific chart panel.
        /// </summary>
        /// <param name="chart">The chart.</param>
        /// <param name="market">Market information.</param>
        /// <param name="restoreID">Id used to persist the state of the indicator in a save / restore layout.</param>
        public CustomIndicator(
            ChartPanel chart,
            BarInterval interval,
            IMarket market,
            string scriptid,
            string restoreID)
            : base(chart, interval, market, scriptid, restoreID, "CUS")
        {
        }

        /// <summary>
        /// Constructs an instance of the study using the data in the target data series.
        /// </summary>
        /// <param name="series">The target series.</param>
        public CustomIndicator(BarDataSeries series, string scriptid)
            : base(series, scriptid)
        {
        }
        #endregion

        #region Implementation

        /// <summary>
        /// Matches the StudyType.Indicator given in the Study attribute above.
        /// </summary>
        public override StudyType StudyType { get { return StudyType.Indicator; } }
        #region Study Summary
        /// <summary>
        /// Maps a plot type to the icon used in the study summary. Several types share an icon:
        /// Band, Line and Step map to Line, and Area and Wavecrest map to Area. Any type without a
        /// case, such as UnDefined, LimitLine or RangeMarkers, gets Empty.
        /// </summary>
        private SummaryIcon GetIconForPlotType(ChartPlotType plottype)
        
        {
            switch (plottype)
            {
                case ChartPlotType.None: return SummaryIcon.Empty;
                case ChartPlotType.Area: return SummaryIcon.Area;
                case ChartPlotType.Band: return SummaryIcon.Line;
                case ChartPlotType.Candlestick: return SummaryIcon.PriceCandleStick;
                case ChartPlotType.Histogram: return SummaryIcon.Bar;
                case ChartPlotType.HLC: return SummaryIcon.PriceHLC;
                case ChartPlotType.Line: return SummaryIcon.Line;
                case ChartPlotType.OHLC: return SummaryIcon.PriceOHLC;
                case ChartPlotType.Point: return SummaryIcon.Sar;
                case ChartPlotType.Step: return SummaryIcon.Line;
                case ChartPlotType.Wavecrest: return SummaryIcon.Area;
                default: return SummaryIcon.Empty;
            }
        }
        #endregion

        #region IStudy methods
        /// <summary>
        /// The default position where this study will be displayed.
        /// </summary>
        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        /// <summary>
        /// configures the value scale for the current study.
        /// </summary>
        /// <returns>An instance of value scale with the configuration to be used.</returns>
        public override IValueScale CreateValueScale()
        {
            // Reuses the earlier scale so its current options carry over. When CUS or its
            // interpreter is null, the scale is stored and returned with no scripted settings
            // applied.
            ValueScale valuescale = mValueScale == null ?
                new ValueScale(Panel, new ValueScaleOptions())
                : mValueScale;
            if (CUS != null && CUS.Interpreter != null)
            {
                object start = CUS.Interpreter.GetStudyConfig("VSCALE_RANGE_START");
                object end = CUS.Interpreter.GetStudyConfig("VSCALE_RANGE_END");
                // Both bounds must be boxed doubles. For example, start 0.0 and end 100.0 pin the
                // scale to 0..100. An integer end such as 100 fails the type test, as does a
                // missing bound, and both fall to the automatic branch.
                if (start is double && end is double)
                {
                    // fixed min max range
                    valuescale.ScaleOptions.BehaviorOptions |= ScaleBehavior.ScaleTight;
                    valuescale.ScaleOptions.FixedMinimum = (double)start;
                    valuescale.ScaleOptions.FixedMaximum = (double)end;
                }
                else
                {
                    // Clears the flag and both limits, so a fixed range the script no longer sets
                    // does not stay on the reused scale.
                    valuescale.ScaleOptions.BehaviorOptions &= ~ScaleBehavior.ScaleTight;
                    valuescale.ScaleOptions.FixedMinimum = null;
                    valuescale.ScaleOptions.FixedMaximum = null;
                }
                object decimals = CUS.Interpreter.GetStudyConfig("VSCALE_DECIMALS");
                // A scripted integer fixes the precision and removes the decimals option from the
                // scale's features. Without one, the option is turned back on.
                if (decimals is int)
                {
                    valuescale.Decimals = (int)decimals;
                    valuescale.OptionalFeatures &= ~ScaleOptitionalFeatures.EnableDecimalsOption;
                }
                else
                {
                    valuescale.OptionalFeatures |= ScaleOptitionalFeatures.EnableDecimalsOption;
                }
            }
            // Kept so GetScaleValueRange can update the same instance later.
            this.mValueScale = valuescale;
            return valuescale;
        }

        /// <summary>
        /// Updates the default configuration for the current study's value scale range.
        /// </summary>
        /// <param name="range">The current drawing range in the visible X-axis.</param>
        /// <returns>The value range to use.</returns>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // Returned unchanged when CUS or its interpreter is null.
            var result = Range<double>.Empty;
            if (CUS != null && CUS.Interpreter != null)
            {
                // update the value scale decimals option when using scripted decimals
                if (mValueScale != null)
                {
                    // Repeats the decimals logic of CreateValueScale, so a change in the script's
                    // decimals reaches the existing scale without building a new one.
                    object decimals = CUS.Interpreter.GetStudyConfig("VSCALE_DECIMALS");
                    if (decimals is int)
                    {
                        mValueScale.Decimals = (int)decimals;
                        mValueScale.OptionalFeatures &= ~ScaleOptitionalFeatures.EnableDecimalsOption;
                    }
                    else
                    {
                        mValueScale.OptionalFeatures |= ScaleOptitionalFeatures.EnableDecimalsOption;
                    }
                }
                object start = CUS.Interpreter.GetStudyConfig("VSCALE_RANGE_START");
                object end = CUS.Interpreter.GetStudyConfig("VSCALE_RANGE_END");
                if (start is double && end is double)
                {
                    // fixed min max range
                    if (mValueScale != null)
                        mValueScale.ScaleOptions.BehaviorOptions |= ScaleBehavior.ScaleTight;
                    // A scripted fixed range is returned as is, and the data scan below is
                    // skipped.
                    return new Range<double>((double)start, (double)end);
                }

                if (mValueScale != null)
                    mValueScale.ScaleOptions.BehaviorOptions &= ~ScaleBehavior.ScaleTight;
                // An empty visible range or an empty series returns a default-constructed range,
                // not Range.Empty.
                if (range.IsEmpty || CUSDataSeries.Count == 0)
                    return new Range<double>();
                IList<PlotConfig> plotfunctions = CUS.Interpreter.PlotFunctions;
                // find minimum and maximum range of data
                List<DataField> fields = new List<DataField>();
                DataDefinition datadef = CUS.DataDefinition;
                // Gathers the data fields of every plot whose type is not None or UnDefined. A
                // field reference missing from the data definition is skipped. Fields shared by
                // several plots are added more than once, which only repeats work for a min/max.
                for (int i = plotfunctions.Count - 1; i >= 0; i--)
                {
                    PlotConfig plot = plotfunctions[i];
                    switch (plot.PlotType)
                    {
                        case ChartPlotType.None:
                        case ChartPlotType.UnDefined:
                            continue;
                        default:
                            foreach (string fieldref in plot.Fields)
                            {
                                DataField field = datadef[fieldref];
                                if (field != null)
                                    fields.Add(field);
                            }
                            break;
                    }
                }
                // Widens the result by each non-null value of each gathered field over the visible
                // points. For example, points (A=2, B=5) and (A=-1, B=null) give a range of -1 to
                // 5.
                foreach (IDataPointValue dp in CUSDataSeries.PointsBetween(range))
                {
                    for (int i = 0; i < fields.Count; i++)
                    {
                        DataField field = fields[i];
                        double? dv = (double?)field.GetFieldValue(dp);
                        if (dv.HasValue)
                        {
                            result = result.Expanded(dv.Value);
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Returns the complete time range for this study.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            // The study covers the same time span as its computed data series.
            return CUSDataSeries.SeriesTimeRange;
        }
        #endregion

        #region Paint
        public override void Paint(PaintArgs p)
        {
            // All rendering goes through DrawChartPlot.
            DrawChartPlot(p);
        }
        #endregion
        #endregion

        #region IConfigurable members
        /// <summary>
        /// The name and id come from the study, while the category members below come from the
        /// owning panel.
        /// </summary>
        public string ObjectName { get { return this.StudyName; } }
        public string ObjectId { get { return this.Id; } }
        public string Category { get { return Panel.Category; } }
        public IConfigCategory ConfigCategory { get { return this.Panel.ConfigCategory; } }
        /// <summary>
        /// Returning false hides none of the study's properties in configuration.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }
        /// <summary>
        /// A property can be edited unless the base class marks it as restricted.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            return !IsPropertyRestricted(propertyname);
        }
        #endregion
        #region Impl
        private void DrawChartPlot(PaintArgs p)
        {
            // The hit cache is cleared on buffered paints before the early return, so stale hit
            // regions go away even when nothing is drawn.
            if (p.IsBuffered) ClearHitCache();

            // code to plot the data chart
            if (p.PlotRange.IsEmpty || CUSDataSeries.Count == 0 || CUS == null)
                return;

            // Saved before any drawing and restored in finally, so clips or transforms set by the
            // helpers do not affect later painting.
            var save = p.Graphics.Save();
            try
            {
                // Holds the pens created inside the loop and disposes them when the loop ends.
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    DataDefinition datadef = CUS.DataDefinition;
                    IList<PlotConfig> plots = CUS.Interpreter.PlotFunctions;
                    for (int i = 0; i < plots.Count; i++)
                    {
                        PlotConfig cfg = plots[i];
                        // A plot with no fields is skipped with a warning. Otherwise its first
                        // field is the main value that is drawn.
                        if (cfg.Fields.Length == 0)
                        {
                            global::Tracing.WarnTrace("CustomIndicator.DrawChartPlot(), Plot config has no data fields.");
                            continue;
                        }
                        string pf = cfg.Fields[0];
                        DataField indicatorfield = datadef[pf];
                        if (indicatorfield == null)
                        {
                            global::Tracing.Trace("CustomIndicator.DrawChartPlot(), Field '{0}' not found in definition.", pf);
                            continue;
                        }
                        switch (cfg.PlotType)
                        {
                            case ChartPlotType.UnDefined:
                            case ChartPlotType.None:
                                break;
                            case ChartPlotType.Line:
                                {
                                    // The Line plot must take following options
                                    // "Color"    The color of the line.
                                    // "LineWeight"    The weight of the line.
                                    ColorValueRef linecolorvalue = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Black);
                                    NumValueRef lineweight = cfg.LineWeight;
                                    // A missing offset value becomes 0 in the call below.
                                    int? offset = cfg.Offset.GetIntValue(0);
                                    // The baseline is drawn at 0 before the line itself.
                                    IStudyExtensions.DrawZeroLine(this, p, 0.0);
                                    DrawLinePlot(p, linecolorvalue, lineweight, cfg.LineStyle, CUSDataSeries, indicatorfield, offset ?? 0);
                                }
                                break;
                            case ChartPlotType.Point:
                                {
                                    // Colors[1] is the up color and Colors[0] the down color,
                                    // which reverses the index order. Histogram uses the same
                                    // mapping.
                                    ColorValueRef upcolor = cfg.Colors.Count > 1 ? cfg.Colors[1] : new ColorValue(Color.Black);
                                    ColorValueRef downcolor = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Cyan);
                                    IStudyExtensions.DrawZeroLine(this, p, 0f);
                                    DrawPointPlot(p, cfg.PointStyle, cfg.PointSize, upcolor, downcolor, CUSDataSeries, indicatorfield, 0);
                                }
                                break;
                            case ChartPlotType.Wavecrest:
                                {
                                    ColorValueRef fillcolorvalue = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Blue);
                                    ColorValueRef fstccolor = cfg.Colors.Count > 1 ? cfg.Colors[1] : new ColorValue(Color.Orange);
                                    ColorValueRef smacolor = cfg.Colors.Count > 2 ? cfg.Colors[2] : new ColorValue(Color.Black);
                                    // Defaults to the shared stock pen, which is not added to
                                    // disposables. Only the pen built from Colors[2] is disposed.
                                    Pen insidepen = Pens.Black;
                                    if (cfg.Colors.Count > 2)
                                    {
                                        Color? smaclr = smacolor.GetColorValue(0);
                                        insidepen = new Pen(smaclr.Value);
                                        disposables.Add(insidepen);
                                    }
                                    // Each level stays 0 when its option is missing, is not a
                                    // NumValueRef, or has no value at index 0.
                                    double referenceValue = 0;
                                    double overbought = 0;
                                    double oversold = 0;
                                    NumValueRef refval = cfg.GetOption("CenterValue") as NumValueRef;
                                    NumValueRef obref = cfg.GetOption("OverBoughtLevel") as NumValueRef;
                                    NumValueRef osref = cfg.GetOption("OverSoldLevel") as NumValueRef;
                                    if (refval != null && refval.GetNumValue(0).HasValue)
                                    {
                                        referenceValue = refval.GetNumValue(0).Value;
                                    }
                                    if (obref != null && obref.GetNumValue(0).HasValue)
                                    {
                                        overbought = obref.GetNumValue(0).Value;
                                    }
                                    if (osref != null && osref.GetNumValue(0).HasValue)
                                    {
                                        oversold = osref.GetNumValue(0).Value;
                                    }
                                    // The baseline follows CenterValue rather than always sitting
                                    // at 0.
                                    IStudyExtensions.DrawZeroLine(this, p, referenceValue);
                                    DrawWavecrestPlot(p, fillcolorvalue, cfg.LineWeight, cfg.LineStyle, fstccolor, insidepen, CUSDataSeries, indicatorfield, referenceValue, overbought, oversold);
                                }
                                break;
                            case ChartPlotType.Histogram:
                                {
                                    ColorValueRef upcolorvalue = cfg.Colors.Count > 1 ? cfg.Colors[1] : new ColorValue(Color.Black);
                                    ColorValueRef downcolorvalue = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Cyan);
                                    // The BarW option sets the bar width and defaults to 1 when
                                    // absent or not numeric.
                                    NumValueRef barwidth = cfg.GetOption("BarW") as NumValueRef;
                                    if (barwidth == null)
                                    {
                                        barwidth = new NumValue(1);
                                    }
                                    DrawHistogramPlot(p, upcolorvalue, downcolorvalue, CUSDataSeries, indicatorfield, barwidth);
                                }
                                break;
                            case ChartPlotType.Step:
                                {
                                    // Step Plot:
                                    // Color    Specifies the color of each step
                                    // LineWeight    Specifies the thickness (in pixels) of each bar.
                                    ColorValueRef stepcolors = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Black);
                                    NumValueRef segmenthickness = cfg.LineWeight;
                                    DrawStepPlot(p, stepcolors, segmenthickness, cfg.LineStyle, CUSDataSeries, indicatorfield);
                                }
                                break;
                            case ChartPlotType.LimitLine:
                                {
                                    // A limit line takes only the last item's value of the field,
                                    // so it is drawn at a single level. The colour is Colors[0],
                                    // falling back to black.
                                    NumValue limitValue = new NumValue((double?)indicatorfield.GetFieldValue(CUSDataSeries.GetLastItem()));
                                    ColorValueRef limitcolor = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Black);
                                    DrawLimitLine(p, limitValue, cfg.LineWeight, limitcolor, cfg.LineStyle);
                                }
                                break;
                            case ChartPlotType.RangeMarkers:
                                {
                                    // Uses the last item's value of the first and second fields as
                                    // start and end. With fewer than two fields the index throws,
                                    // and the catch below logs it, so plots after this one are not
                                    // drawn in this paint.
                                    NumValue startValue = new NumValue((double?)indicatorfield.GetFieldValue(CUSDataSeries.GetLastItem()));
                                    NumValue endValue = new NumValue((double?)datadef[cfg.Fields[1]].GetFieldValue(CUSDataSeries.GetLastItem()));
                                    // Colors[1] sets the marker color and defaults to Color.Empty,
                                    // while Colors[0] sets the shading and defaults to gray.
                                    ColorValueRef color = cfg.Colors.Count > 1 ? cfg.Colors[1] : new ColorValue(Color.Empty);
                                    ColorValueRef shadingColor = cfg.Colors.Count > 0 ? cfg.Colors[0] : new ColorValue(Color.Gray);
                                    DrawRangeMarkers(p, startValue, endValue, cfg.LineWeight, shadingColor, cfg.LineStyle, color);
                                }
                                break;

                            default:
                                Pen linePen = new Pen(Color.Black, 2);
                                linePen.EndCap = LineCap.Round;
                                disposables.Add(linePen);
                                IStudyExtensions.DrawLinePlot(this, p, linePen, CUSDataSeries, indicatorfield, 0);
                                break;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // Render errors are logged and not rethrown, so a failing script does not break
                // painting of the chart.
                global::Tracing.ErrorTrace("CustomIndicator.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                // Runs on every path after the save, including errors, and puts back the state
                // saved before drawing.
                p.Graphics.Restore(save);
            }
        }
        #endregion

    }
}
