/*
 * Shows a study whose values come from a user-defined script as an overlay on the price chart,
 * drawn with the chart's existing scale rather than one of its own. Paint hands off to
 * DrawChartPlot, which walks the script interpreter's plot functions in order. For each plot it
 * picks colours, weight, offset and fields by plot type, using fallback defaults, and passes them
 * with CUSDataSeries to the inherited drawing helpers. GetSummary reports the latest or nearest
 * computed value. The IConfigurable members expose the study's name and id to the configuration
 * system, and restricted properties are reported as disabled.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX;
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
    /// This class allows a Custom Study to be displayed in the chart.
    /// </summary>
    [Study("CUS", "Custom Overlay", StudyType.Overlay, StudyCategory.None, Description = "A custom overlay study that is computed according to a user-defined formula.",
        Enabled = true)]
    [Configurable("Custom Overlay Study", "Computes a custom overlay study calculation using a user-defined formula.")]
    class CustomOverlay : CustomStudy, IConfigurableEx, IConfigurable
    {
        //****************************************************
        #region CustomOverlay : Construction
        //****************************************************

        public CustomOverlay(ChartPanel chart, BarInterval interval, IMarket market, string scriptid, string restoreID)
            : base(chart, interval, market, scriptid, restoreID, "CUS")
        {
        }
        
        /// <summary>
        /// Builds the study over an existing bar data series, while the constructor above builds it
        /// from chart, interval and market and passes "CUS" as the study code.
        /// </summary>
        public CustomOverlay(BarDataSeries series, string scriptid)
            : base(series, scriptid)
        {
        } 

        //****************************************************
        #endregion
        //****************************************************

        public override StudyType StudyType
        {
            get { return StudyType.Overlay; }
        }

        /// <summary>
        /// Gives StudyName alone when the series is empty, and Summary.Empty when summaries are
        /// switched off. DateTime.MaxValue asks for the newest value, and any other time picks the
        /// item nearest to it.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            if(CUSDataSeries.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName);

            IDataPointValue value = null;

            if (time != DateTime.MaxValue)
            {
                value = CUSDataSeries.GetNearestItem(time);
            }
            else
            {            
                // Take the last item.
                value = CUSDataSeries[CUSDataSeries.Count - 1];
            }
            
            // Rounds to two decimals, so a value of 1234.567 shows as "CUS 1234.57" when StudyName
            // is "CUS".
            var valueStr = String.Format("{0:F2}", value.Value);
            return new Summary(SummaryIcon.Line, StudyName + " " + valueStr);
        }
        
        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }
        
        /// <summary>
        /// Always throws, so callers must place this study on a panel that already has a value
        /// scale.
        /// </summary>
        public override DALLEDEX.T4Chart.Scales.IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        /// <summary>
        /// Returns an empty range, so the overlay adds nothing to the value range the panel scales
        /// to.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            return new Range<double>();
        }

        public override TimeRange GetTimeRange()
        {            
            // The time extent follows the computed series rather than the source bars.
            return CUSDataSeries.SeriesTimeRange; 
        }
        
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        #region CustomOverlay : IConfigurable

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
            get { return StudyName; }
        }

        public IConfigCategory ConfigCategory
        {
            get
            {
                // Builds a new category object on every read, keyed by UniqueId and labelled with
                // StudyName.
                return new SimpleConfigCategory(UniqueId, StudyName);
            }
        }

        #endregion

        /// <summary>
        /// No property is hidden from the configuration view.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {            
            // A property can be edited only when it is not restricted.
            bool enabled = !IsPropertyRestricted(propertyname);           
            return enabled;
        }

        private void DrawChartPlot(PaintArgs p)
        {
            // The hit cache is cleared only on buffered paints, and before the early return, so
            // old hit regions go even when nothing is drawn this time.
            if (p.IsBuffered)
                ClearHitCache();

            // Nothing is drawn when the plot area is empty or the script has produced no values.
            if (p.PlotRange.IsEmpty || CUSDataSeries.Count == 0)
                return;

            // The graphics state is saved here and restored in finally, so clip or transform
            // changes made by the helpers never leak to later painting, even when a plot throws.
            var state = p.Graphics.Save();

            try
            {
                // Collects disposable drawing objects, such as the default pen below, so they are
                // released after all plots are drawn.
                using (DisposableCollection resources = new DisposableCollection())
                {
                    var dataDefinition = CUS.DataDefinition;
                    var plots = CUS.Interpreter.PlotFunctions;
                    // Plots are drawn in interpreter order, so a later plot paints over an earlier
                    // one.
                    for(var i = 0; i < plots.Count; i++)
                    {
                        var plot = plots[i];

                        // Plots with no fields are skipped with a warning, because the next step
                        // reads Fields[0].
                        if (plot.Fields.Length == 0)
                        {
                            Tracing.WarnTrace("CustomOverlay.DrawChartPlot(), Plot config has no data fields.");
                            continue;
                        }

                        // Get the datafield for this plot
                        var datafield = dataDefinition[plot.Fields[0]];

                        switch (plot.PlotType)
                        {
                            case ChartPlotType.None:
                            case ChartPlotType.UnDefined:
                                break;

                            case ChartPlotType.Line:
                            {
                                // The line colour defaults to black, and the offset comes from the
                                // first offset value, becoming 0 when that value is null.
                                var color = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Black);
                                var weight = plot.LineWeight;
                                var offset = plot.Offset.GetIntValue(0);

                                DrawLinePlot(p, color, weight, plot.LineStyle, CUSDataSeries, datafield, offset.GetValueOrDefault(), false);
                            } break;
                            
                            case ChartPlotType.Band:
                            {
                                // A band reads three fields: Fields[0] as the main line, Fields[1]
                                // as the upper edge and Fields[2] as the lower edge. Fill opacity
                                // comes from the "FillOpacity" option when that is a NumValueRef,
                                // and is otherwise 8.0.
                                var upperColor = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Green);
                                var lowerColor = plot.Colors.Count > 1 ? plot.Colors[1] : ColorValue.Empty;
                                var opacity = plot.GetOption("FillOpacity") as NumValueRef ?? new NumValue(8.0);
                                var weight = plot.LineWeight;
                                var offset = plot.Offset.GetIntValue(0);

                                var upperField = dataDefinition[plot.Fields[1]];
                                var lowerField = dataDefinition[plot.Fields[2]];

                                DrawBandPlot(p, upperColor, weight, lowerColor, opacity, CUSDataSeries, datafield, upperField, lowerField, offset.GetValueOrDefault());
                            } break;

                            case ChartPlotType.Ribbon:
                            {
                                // The ribbon fill between the two fields is drawn first, and then
                                // both lines are drawn over it, so the edges stay visible above
                                // the fill.
                                var color1 = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Green);
                                var color2 = plot.Colors.Count > 1 ? plot.Colors[1] : ColorValue.Empty;
                                var opacity = plot.GetOption("FillOpacity") as NumValueRef ?? new NumValue(8.0);
                                var weight = plot.LineWeight;
                                var offset = plot.Offset.GetIntValue(0);

                                var field1 = dataDefinition[plot.Fields[0]];
                                var field2 = dataDefinition[plot.Fields[1]];
                                DrawRibbonPlot(p, weight, color1, color2, color1, color2, opacity, CUSDataSeries, field1, field2, offset.GetValueOrDefault());
                                DrawLinePlot(p, color1, plot.LineWeight, plot.LineStyle, CUSDataSeries, field1, offset.GetValueOrDefault());
                                DrawLinePlot(p, color2, plot.LineWeight, plot.LineStyle, CUSDataSeries, field2, offset.GetValueOrDefault());
                            } break;

                            case ChartPlotType.Point:
                            {
                                // Colors[0], default cyan, is the main point colour. Colors[1],
                                // default black, is passed as the second colour. The zero line is
                                // drawn before the points so they sit on top of it.
                                var sigcolor = plot.Colors.Count > 1 ? plot.Colors[1] : new ColorValue(Color.Black);
                                var color = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Cyan);

                                this.DrawZeroLine(p);
                                DrawPointPlot(p, plot.PointStyle, plot.PointSize, sigcolor, color, CUSDataSeries, datafield);
                            } break;

                            // Wavecrest and Histogram plots draw nothing here.
                            case ChartPlotType.Wavecrest:
                            {

                            } break;

                            case ChartPlotType.Histogram:
                            {

                            } break;

                            case ChartPlotType.Step:
                            {
                                // Step plots take colour, weight and style but no offset.
                                var color = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Black);
                                var weight = plot.LineWeight;

                                DrawStepPlot(p, color, weight, plot.LineStyle, CUSDataSeries, datafield);
                            } break;

                            case ChartPlotType.LimitLine:
                            {
                                // The limit line uses one value, read from the last item of the
                                // series, not a value per bar.
                                var val = new NumValue((double?)datafield.GetFieldValue(CUSDataSeries.GetLastItem()));
                                // The colour is taken from Colors[0], falling back to black.
                                var color = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Black);
                                DrawLimitLine(p, val, plot.LineWeight, color, plot.LineStyle);
                            } break;

                            case ChartPlotType.RangeMarkers:
                            {
                                // The upper value comes from Fields[0] and the lower value from
                                // Fields[1], both read at the last item. The second colour
                                // defaults to Color.Empty and the first to gray.
                                var val = new NumValue((double?)datafield.GetFieldValue(CUSDataSeries.GetLastItem()));
                                var valLower = new NumValue((double?)dataDefinition[plot.Fields[1]].GetFieldValue(CUSDataSeries.GetLastItem()));
                                var color2 = plot.Colors.Count > 1 ? plot.Colors[1] : new ColorValue(Color.Empty);
                                var color1 = plot.Colors.Count > 0 ? plot.Colors[0] : new ColorValue(Color.Gray);

                                DrawRangeMarkers(p, val, valLower, plot.LineWeight, color1, plot.LineStyle, color2);
                            } break;

                            default:
                            {
                                // Any other plot type falls back to a fixed 2-pixel black pen with
                                // round end caps. The pen is added to resources so it is disposed
                                // after drawing.
                                var pen = new Pen(Color.Black, 2f) { EndCap = LineCap.Round };
                                resources.Add(pen);
                                this.DrawLinePlot(p, pen, CUSDataSeries, datafield);
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Render errors are logged and swallowed. Plots drawn before the failure remain,
                // while later plots in the loop are skipped for this paint.
                Tracing.ErrorTrace("CustomOverlay.DrawChartPlot(), Render failed. {0}", e);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }
        
        /// <summary>
        /// Exposes the computed series to callers that read study values directly.
        /// </summary>
        public DataSeries DataSeries
        {
            get { return CUSDataSeries; }
        }
    }
}
