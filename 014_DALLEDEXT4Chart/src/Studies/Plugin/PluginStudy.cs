/*
 * Base for chart studies backed by a plug-in. It resolves the plug-in instance from a lazy export
 * and mirrors the plug-in's output series as chart data, described by attributes on the point type
 * T. The chart drives OnRecomputeStudy and OnUpdateStudy, which pass bar data to the plug-in's
 * ComputeStudy. Paint builds RenderArgs with scale and style adapters and passes the study itself
 * as renderer, so the plug-in calls back into PlotLine, PlotPoints and PlotHistogram during
 * RenderStudy. The plug-in's StudyUpdated event comes back as recompute or refresh requests, and
 * Dispose unsubscribes and releases the instance.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Reflection;
using DALLEDEX.Plugin.Chart;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.T4Chart.ChartData;
using DataPoint = DALLEDEX.Plugin.Chart.DataPoint;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    /// <summary>
    /// The base class definition for pluggable chart studies.
    /// </summary>
    internal abstract partial class PluginStudy<T> : Study, 
        IConfigurableEx, IConfigurable, IDataProvider, IPluginIdentifier, RenderArgs.IPlotRenderer
        where T : DataPoint
    {
        /// <summary>
        /// Static in a generic class, so each closed type PluginStudy&lt;T&gt; has its own
        /// definition. The static constructor builds it once from T's attributes, and all instances
        /// of that type share it.
        /// </summary>
        protected static readonly DataDefinition DataDef;

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Gets the unique data definition for the study.
        /// </summary>
        public DataDefinition DataDefinition { get { return DataDef; } }

        /// <summary>
        /// Gets the study as a chart data source.
        /// </summary>
        public IDataSource Data { get { return PluginData; } }

        public abstract IConfigCategory ConfigCategory { get; }

        /// <summary>
        /// Kept so that Dispose can hand the same export back to PluginStudyLoader and MetaID can
        /// read its metadata.
        /// </summary>
        private Lazy<IChartStudy, IChartStudyMetadata> Export { get; set; }

        /// <summary>
        /// Gets the bound <see cref="IChartStudy"/> plug-in instance.
        /// </summary>
        protected IChartStudy Plugin { get; private set; }

        /// <summary>
        /// Gets the underlying data series for the plug-in.
        /// </summary>
        protected PluginDataSeries<T> PluginData { get; private set; }

        /// <summary>
        /// Constructs an instance with a label specified.
        /// </summary>
        protected PluginStudy(ChartPanel chart
                                , BarInterval interval
                                , MarketData.IMarket market
                                , string restoreID
                                , string label
                                , Lazy<IChartStudy, IChartStudyMetadata> export)
            : base(chart, interval, market, restoreID, label )
        {
            // Export.Value yields the plug-in instance. Plugin must be set before PluginData wraps
            // Plugin.Data and before the StudyUpdated handler is attached.
            Export = export;
            Plugin = Export.Value;
            PluginData = new PluginDataSeries<T>(Plugin.Data);
            Plugin.StudyUpdated += Plugin_StudyUpdated;
        }

        /// <summary>
        /// Same setup as the other constructor, for a study built on an existing bar series.
        /// </summary>
        protected PluginStudy(BarDataSeries series, string id, Lazy<IChartStudy, IChartStudyMetadata> export) : base(series)
        {
            Export = export;
            Plugin = Export.Value;
            PluginData = new PluginDataSeries<T>(Plugin.Data);
            Plugin.StudyUpdated += Plugin_StudyUpdated;
        }

        /// <summary>
        /// Runs once per T before first use. When T carries DataPointExportAttribute, the
        /// definition takes its series name and one field per public property carrying
        /// DataValueExportAttribute; name, primary flag, format string and market-price flag come
        /// from that attribute. Without the type attribute the definition has an empty name and no
        /// fields, so field lookups in the plot methods fail and scale ranges stay empty.
        /// </summary>
        static PluginStudy()
        {
            var dp_type = typeof(T);

            // examine the structure of the data point type to look for the export info
            var export_info = dp_type.GetCustomAttribute<DataPointExportAttribute>(false);
            if (export_info != null)
            {
                DataDef = new DataDefinition(export_info.SeriesName, typeof(T));

                // get value properties with export attributes
                var props = dp_type.GetProperties();
                foreach (var p in props)
                {
                    var value_export_info = p.GetCustomAttribute<DataValueExportAttribute>(false);
                    if (value_export_info != null)
                        DataDef.AddDataField(new DataField(p, value_export_info.Name, p.Name, p.PropertyType
                                                            , value_export_info.IsPrimary, value_export_info.FormatString, value_export_info.IsMarketPrice, true));
                }
            }
            else
                DataDef = new DataDefinition("", typeof(T));
        }

        /// <summary>
        /// Base disposal runs first. The null check makes a second call harmless: the first call
        /// detaches the handler, returns the instance to PluginStudyLoader exactly once and clears
        /// Plugin.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            if (Plugin != null)
            {
                Plugin.StudyUpdated -= Plugin_StudyUpdated;
                PluginStudyLoader.ReleasePluginInstance(Export);
                Plugin = null;
            }
        }

        #region IConfigurable Members

        /// <summary>
        /// Gets/sets the custom property for the study.
        /// </summary>
        [PropertyConfigAttribute("Custom Label", "Custom label for this study.")]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Assigning the current value does nothing; only a real change raises
                // OnConfigChanged.
                if (CustomLabel != value)
                {
                    CustomLabel = value;
                    OnConfigChanged();
                }
            }
        }
        #endregion

        /// <summary>
        /// Identifies the plug-in type from its export metadata, while Id below identifies this
        /// study instance through UniqueId.
        /// </summary>
        public override string MetaID
        {
            get { return Export.Metadata.UniqueID; }
        }

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            get
            {
                // Only an empty string falls back to the plug-in's own name; a null CustomLabel is
                // returned as it is.
                if (CustomLabel == string.Empty)
                    return Plugin.StudyName;

                return CustomLabel;
            }
        }

        /// <summary>
        /// Gets the summary values for the study.
        /// </summary>
        public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
        {
            // The plug-in receives the time, market, bar arguments and a snapshot of its own data.
            // Each summary it returns becomes a Summary with no icon, keeping its text and color.
            var args = new PluginSummaryArgs(time, this.Market, BarData.Args, Plugin.Data.GetSnapshot());
            var list = new List<Summary>();
            foreach (var sum in Plugin.GetSummaries(args))
            {
                list.Add(new Summary(SummaryIcon.None, sum.SummaryText, sum.TextColor));
            }
            return list;
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        public override int PreceedingIntervals
        {
            get { return Plugin.PreceedingIntervals; }
        }

        /// <summary>
        /// Only fields flagged IsTickPrice count, so the range matches a shared price scale; the
        /// indicator subclass widens this to all fields. Points in the range, end included, add
        /// each non-null value, and an empty scan gives the default Range.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            var val_range = new Range<double>();
            foreach (var dp in PluginData.GetPointsBetween(range, RangeType.IncludeEnd))
            {
                for (int i = 0; i < DataDef.FieldCount; i++)
                {
                    if (DataDef[i].IsTickPrice)
                    {
                        var val = DataDef[i].GetFieldValue(dp);
                        if (val != null)
                            val_range = val_range.Expanded(Convert.ToDouble(val));
                    }
                }
            }
            return val_range;
        }

        /// <summary>
        /// Decides how much data the study needs loaded. A negative PreceedingIntervals means all
        /// data, so the whole bar series range is returned. Otherwise the computed series' range is
        /// used, except when nothing is computed yet and the bars outnumber PreceedingIntervals;
        /// then the full bar range is returned. Example with 20 preceding intervals: no points and
        /// 100 bars gives the bar range, while no points and 10 bars gives the empty computed
        /// range.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            if (Plugin.PreceedingIntervals < 0) // all data required
                return BarData.SeriesTimeRange;

            var time_range = PluginData.SeriesTimeRange;
            if (time_range.IsEmpty)
            {
                // make sure we load the full native interval
                if (BarData.Count > Plugin.PreceedingIntervals)
                {
                    return BarData.SeriesTimeRange;
                }
            }
            return time_range;
        }

        #region RenderArgs class

        /// <summary>
        /// Time scale abstraction
        /// </summary>
        private class PluginTimeScale : RenderArgs.ITimeScale
        {
            public PluginTimeScale(TimeScale scale)
            {
                TimeScale = scale;
            }

            public TimeScale TimeScale { get; private set; }

            public float GetTimePosition(DateTime dt)
            {
                return TimeScale.GetTimePosition(dt);
            }
        }

        /// <summary>
        /// Value scale abstraction
        /// </summary>
        private class PluginValueScale : RenderArgs.IValueScale
        {
            public PluginValueScale(IValueScale scale)
            {
                ValueScale = scale;
            }

            public IValueScale ValueScale { get; private set; }

            /// <summary>
            /// Forwards to ValuePosition on the panel's scale, returning a pixel position as float.
            /// </summary>
            public float GetValuePosition(double v)
            {
                return ValueScale.ValuePosition(v);
            }
        }

        /// <summary>
        /// Opaque price formatter
        /// </summary>
        private class PluginPriceFormatter : RenderArgs.IPriceFormatter
        {
            public PluginPriceFormatter(Func<decimal, string> fmt)
            {
                PriceFormatter = fmt;
            }

            public Func<decimal, string> PriceFormatter;

            /// <summary>
            /// Calls the delegate built in Paint, which converts the decimal to double and formats
            /// it with the study's GetFormattedPrice.
            /// </summary>
            public string FormatPriceValue(decimal price)
            {
                return PriceFormatter(price);
            }
        }
        #endregion

        /// <summary>
        /// Overriden to paint the study.
        /// </summary>
        /// <param name="p"></param>
        public override void Paint(PaintArgs p)
        {
            // Graphics state is saved before the plug-in draws and restored in finally. Transforms
            // or clipping the plug-in sets therefore do not carry over to later drawing, even
            // after an exception.
            var gs = p.Graphics.Save();
            try
            {
                var range = p.PlotRange;

                // RenderArgs carries adapters for market, scales, price formatting and styles, a
                // snapshot of the plug-in data, and this study as IPlotRenderer. PaintArgs p goes
                // in as the final argument, and the plot callbacks below expect to find it as
                // r.Tag.
                var args = new RenderArgs(new PluginMarketDefinition(BarData.Market)
                                        , Plugin.Data.GetSnapshot()
                                        , range
                                        , p.Graphics
                                        , p.GC
                                        , Rectangle.Round(p.PlotRect)
                                        , new PluginTimeScale(p.TimeScale)
                                        , new PluginValueScale(p.ValueScale)
                                        , new PluginPriceFormatter((v) => GetFormattedPrice((double)v))
                                        , (RenderArgs.IPlotRenderer)this
                                        , new PluginRenderStyles(p.DisplayProperties, Panel.Chart.Font)
                                        , p
                                        );
                // A failure inside the plug-in is logged and not rethrown, so it does not
                // propagate out of Paint.
                Plugin.RenderStudy(args);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PluginStudy.Paint(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }

        /// <summary>
        /// Computes the study.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            // BeginUpdate and EndUpdate bracket the whole recompute. EndUpdate sits in finally so
            // the pair stays balanced when clearing or computing throws.
            Plugin.Data.BeginUpdate();
            try
            {
                // The series is cleared and the start point passed as null, unlike OnUpdateStudy,
                // which passes the last computed item.
                PluginData.Clear();

                BarDataSeries series = BarData;
                var args = new PluginUpdateArgs(BarData.Market, series, null);
                Plugin.ComputeStudy(args);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PluginStudy.OnRecomputeStudy(), [{0}], Error: {1}", StudyName, ex);
            }
            finally
            {
                Plugin.Data.EndUpdate();
            }
        }

        /// <summary>
        /// Reset only clears the mirrored series; the plug-in is not called.
        /// </summary>
        protected override void OnResetStudy()
        {
            PluginData.Clear();
        }

        /// <summary>
        /// Updates the study from its last point on: the plug-in gets that point as StartPt.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // Unlike the recompute, no BeginUpdate/EndUpdate pair is used here; errors are logged
            // and not rethrown.
            try
            {
                var args = new PluginUpdateArgs(BarData.Market, BarData, Plugin.Data.GetLastItem());
                Plugin.ComputeStudy(args);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PluginStudy.OnUpdateStudy(), [{0}], Error: {1}", StudyName, ex);
            }
        }

        #region IPlotRenderer Members

        /// <summary>
        /// Needs r.Tag to hold the PaintArgs set in Paint; otherwise it logs and draws nothing. The
        /// axis line is drawn dashed at the given value.
        /// </summary>
        public void DrawAxisLine(RenderArgs r, double value)
        {
            var paint_args = r.Tag as PaintArgs;
            if (paint_args == null)
            {
                Tracing.ErrorTrace("PluginStudy.DrawAxisLine(), Invalid paint args.");
                return;
            }
            IStudyExtensions.DrawZeroLine(this, paint_args, value, LineStyle.Dash);
        }

        public void PlotLine(RenderArgs r, string dataValue, Pen pen)
        {
            // Fields are looked up by exact, case-sensitive name, and an unknown name is logged
            // with nothing drawn. The same lookup and Tag check guard every plot method below.
            var field = DataDefinition[dataValue];
            if (field == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotLine(), Data definition does not contain a field named '{0}. (Note that field names are case-sensitive.)'", dataValue);
                return;
            }

            var paint_args = r.Tag as PaintArgs;
            if (paint_args == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotLine(), Invalid paint args.");
                return;
            }
            IStudyExtensions.DrawLinePlot(this, paint_args, pen, Data, field);
        }

        public void PlotPoints(RenderArgs r, string dataValue, DALLEDEX.Plugin.Chart.PointStyle style, float size, Color color)
        {
            var field = DataDefinition[dataValue];
            if (field == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotPoints<>(), Data definition does not contain a field named '{0}. (Note that field names are case-sensitive.)'", dataValue);
                return;
            }

            var paint_args = r.Tag as PaintArgs;
            if (paint_args == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotPoints<>(), Invalid paint args.");
                return;
            }
            // The plug-in PointStyle is cast to the chart's PointStyle by integer value, and both
            // pen and brush of the given color come from the RenderArgs.
            IStudyExtensions.DrawPointPlot(this, paint_args, (DALLEDEX.T4Chart.PointStyle)(int)style, size, r.GetPen(color), r.GetBrush(color), Data, field, 0);
        }

        public void PlotPoints(RenderArgs r, string dataValue, Image image)
        {
            var field = DataDefinition[dataValue];
            if (field == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotPoints(), Data definition does not contain a field named '{0}. (Note that field names are case-sensitive.)'", dataValue);
                return;
            }

            var paint_args = r.Tag as PaintArgs;
            if (paint_args == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotPoints(), Invalid paint args.");
                return;
            }
            IStudyExtensions.DrawPointPlot(this, paint_args, PointStyle.Circle, 8f, Pens.Red, Brushes.Yellow, Data, field, 0);
        }

        public void PlotHistogram(RenderArgs r, string dataValue, Color barColor)
        {
            // derive a border color that contrasts with the fill
            float brightness = barColor.GetBrightness();
            // The border is shifted 0.15 in brightness away from the fill: dark fills below 0.25
            // get a lighter border and all others a darker one. A fill at 0.1 gets a 0.25 border;
            // a fill at 0.6 gets 0.45. The bars then use full width (1f).
            if (brightness < 0.25)
                brightness += 0.15f;
            else
                brightness -= 0.15f;

            var border_color = barColor.SetBrightness(brightness);
            PlotHistogram(r, dataValue, r.GetPen(border_color), r.GetBrush(barColor), 1f);
        }

        public void PlotHistogram(RenderArgs r, string dataValue, Pen borderPen, Brush fillBrush, float barWidthPct)
        {
            var field = DataDefinition[dataValue];
            if (field == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotHistogram(), Data definition does not contain a field named '{0}. (Note that field names are case-sensitive.)'", dataValue);
                return;
            }

            var paint_args = r.Tag as PaintArgs;
            if (paint_args == null)
            {
                Tracing.ErrorTrace("PluginStudy.PlotHistogram(), Invalid paint args.");
                return;
            }
            IStudyExtensions.DrawHistogramPlot(this, paint_args, borderPen, fillBrush, Data, field, barWidthPct);
        }
        #endregion

        /// <summary>
        /// Maps the plug-in's requests: RecomputeStudy marks the study for recompute, and
        /// RefreshPanel refreshes the chart. The two are checked separately, not as else-if.
        /// </summary>
        private void Plugin_StudyUpdated(object sender, StudyUpdatedEventArgs e)
        {
            if (e.Update == StudyUpdatedEventArgs.UpdateType.RecomputeStudy)
            {
                MarkNeedsRecompute();
            }
            // The refresh is queued through Chart.BeginInvoke rather than run inside the event
            // handler.
            if (e.Update == StudyUpdatedEventArgs.UpdateType.RefreshPanel)
            {
                // the chart panel needs to be refreshed
                Chart.BeginInvoke(new Action(() => { Chart.Refresh(); }));
            }
        }

        #region IConfigParameterSource Members

        /// <summary>
        /// These members present the study to the configuration system, using StudyName as both
        /// object name and category and Id as object ID.
        /// </summary>
        public string ObjectName { get { return StudyName; } }

        public string ObjectId { get { return Id; } }

        public string Category { get { return StudyName; } }

        public bool FilterProperty(string propertyname) { return IsPropertyFiltered(propertyname); }

        public bool IsEnabled(string propertyname) { return IsPropertyEnabled(propertyname); }


        /// <summary>
        /// Builds configuration parameters from the plug-in's public properties, not the study's.
        /// </summary>
        public List<ConfigParameter> GetExConfigParameters(int groupordinal)
        {
            var props = new List<ConfigParameter>();

            var p = new List<PropertyInfo>(Plugin.GetType().GetProperties());
            // Properties are stably sorted by MetadataToken, so their order, and the ordinal i
            // given to each parameter, is the same on every call.
            p.StableSortInPlace((a, b) =>
            {
                if (a != null && b != null)
                    return a.MetadataToken.CompareTo(b.MetadataToken);
                return 0;
            });

            for (int i = 0; i < p.Count; i++)
            {
                var info = p[i];
                // Each PropertyConfigAttribute found, inherited ones included, adds one
                // ConfigParameter. A property with none is skipped, and one with several appears
                // several times.
                object[] attrs = info.GetCustomAttributes(typeof(PropertyConfigAttribute), true); //gets all Configurable attributes
                foreach (Object attr in attrs)
                {
                    PropertyConfigAttribute conf_attr = attr as PropertyConfigAttribute;
                    var targetobject = Plugin; // the plugin becomes the target object now (not the study)
                    var param = PropertyParameter.CreatePropertyParameter(targetobject, info, false);
                    // The parameter reads and writes the plug-in instance, while the
                    // ConfigParameter is tied to this study and chart and carries the sorted index
                    // i and the metadata token.
                    var config = new ConfigParameter(Chart, this, groupordinal, info.Name, i, info.MetadataToken, param, conf_attr);
                    props.Add(config);
                }
            }
            return props;
        }
        #endregion
    }
}
