/*
 * Runs a script registered under an ID over the study's bar data and writes the script's output
 * into one DataSeries, which the study also exposes to other consumers as an IDataProvider.
 * OnRecomputeStudy looks the script up in ScriptRegistry, clears the series and builds a new
 * CUSScript from it. OnUpdateStudy advances the existing script, unless none exists yet or the
 * interpreter's ConfigUpdated flag is set; that flag is raised when a parameter from
 * GetExConfigParameters is edited, and UpdateRequired reports it back to the base class. Summaries
 * and parameter lists are read from the live interpreter. The remaining protected helpers paint
 * limit lines, range bands, lines, steps, histograms, points, wavecrests, ribbons and bands. Most
 * of them split each series between a buffered pass, which draws the settled points, and a
 * non-buffered pass, which draws the part at or near the last, still changing point.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Scripting;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Studies.Definitions;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Subclasses supply StudyType and do their own painting by passing value references and data
    /// fields to the protected Draw helpers below. The series they draw is normally CUSDataSeries,
    /// which the script fills.
    /// </summary>
    abstract class CustomStudy : Study, IDataProvider
    {
        public abstract StudyType StudyType { get; }

        /// <summary>
        /// Cached definition. OnRecomputeStudy and GetExConfigParameters fill it, and setting
        /// ScriptID clears it. While it is null, ScriptDefinition and ScriptID fall back to the raw
        /// ID.
        /// </summary>
        ScriptedStudyDefinition mScriptDefinition = null;
        /// <summary>
        /// Registry key of the script. It stays empty when the first constructor is used, until
        /// ScriptID is set.
        /// </summary>
        string mScriptID = string.Empty;
        /// <summary>
        /// The running script. It stays null until the first recompute or parameter request, and a
        /// new one replaces it on every recompute.
        /// </summary>
        CUSScript mCUS = null;
        /// <summary>
        /// The same state object is handed to every CUSScript this study creates, so values a user
        /// has configured outlive recomputes and script rebuilds.
        /// </summary>
        ConfigurationState mScriptState = new ConfigurationState();
        /// <summary>
        /// Output series. It is cleared, never replaced, so subscribers and the Data property
        /// always refer to this one instance.
        /// </summary>
        DataSeries mData = new DataSeries();

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        public CustomStudy(ChartPanel chart, BarInterval interval, MarketData.IMarket market, string restoreID, string defaultlabel)
            : base(chart, interval, market, restoreID, defaultlabel)
        {
            // Every constructor hooks the series so that changes made by the script are passed on
            // to this study's own DataSourceUpdated listeners, with the study as sender.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public CustomStudy(ChartPanel chart, BarInterval interval, MarketData.IMarket market, string scriptid, string restoreID, string defaultlabel)
            : base(chart, interval, market, restoreID, defaultlabel)
        {
            mScriptID = scriptid;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public CustomStudy(BarDataSeries series, string scriptid)
            : base(series)
        {
            mScriptID = scriptid;
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Passes on a series change with the study as sender. An exception thrown by any listener
        /// is traced and swallowed, so a failing subscriber cannot abort the script's write into
        /// the series.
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
                    Tracing.ErrorTrace("CustomStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Returns the cached definition when there is one; otherwise it asks the registry on every
        /// call without caching, and returns null for an unregistered ID.
        /// </summary>
        public ScriptedStudyDefinition ScriptDefinition
        {
            get
            {
                if (mScriptDefinition != null)
                    return mScriptDefinition;

                return ScriptRegistry.Instance.GetScript(mScriptID);
            }
        }

        /// <summary>
        /// Refines the base answer only when the base reports no update and a script with an
        /// interpreter exists. An edited parameter forces a full recompute. A script that carries
        /// the Timer flag asks for an Update on every poll, so it keeps refreshing without new
        /// bars. For example, base None with Timer set gives Update; base ReCompute is returned
        /// unchanged.
        /// </summary>
        public override StudyUpdateType UpdateRequired
        {
            get
            {
                if (base.UpdateRequired == StudyUpdateType.None && mCUS != null && mCUS.Interpreter != null)
                {
                    if (mCUS.Interpreter.ConfigUpdated)
                    {
                        // ConfigUpdated is checked before Timer, so a parameter edit on a timer
                        // script still yields a full recompute.
                        return StudyUpdateType.ReCompute;
                    }
                    else if ((mCUS.Interpreter.ScriptProperties & SCriptProperties.Timer) == SCriptProperties.Timer)
                    {
                        return StudyUpdateType.Update;
                    }
                }
                return base.UpdateRequired;
            }
        }

        protected CUSScript CUS { get { return mCUS; } set { mCUS = value; } }
        /// <summary>
        /// Read-only on purpose: subclasses can read and change the shared state but cannot swap
        /// it, which would break the link between configured values and new scripts.
        /// </summary>
        protected ConfigurationState ScriptState { get { return mScriptState; } }
        protected DataSeries CUSDataSeries { get { return mData; } }

        /// <summary>
        /// The getter prefers the loaded definition's StudyID. The setter drops both the cached
        /// definition and the script, so the next OnUpdateStudy sees a null CUS and recomputes with
        /// the new ID.
        /// </summary>
        [PropertyConfig("SciptID", "ID of the script for this study.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        public string ScriptID { get { return mScriptDefinition != null ? mScriptDefinition.StudyID : mScriptID; } set { mScriptID = value; mScriptDefinition = null; mCUS = null; } }
        /// <summary>
        /// Builds the editable parameter list for the given group. If no script exists yet, it
        /// looks the ID up and constructs one, without computing, only so the interpreter can name
        /// its configurable variables; an unregistered ID gives an empty list. Each variable that
        /// has a value in the shared state becomes one ConfigParameter. A variable missing from the
        /// state is traced and skipped, so the ordinals handed out can have gaps, e.g. 0, 2, 3.
        /// </summary>
        public List<ConfigParameter> GetExConfigParameters(int groupordinal)
        {
            if (mCUS == null)
            {
                mScriptDefinition = ScriptRegistry.Instance.GetScript(mScriptID);
                if (mScriptDefinition == null)
                {
                    Tracing.Trace("CustomStudy.GetExConfigParameters(), Unable to locate script with ID: {0}", mScriptID);
                    return new List<ConfigParameter>();
                }
                // The new script is kept in mCUS; because it has not been recomputed, the next
                // OnUpdateStudy only recomputes if a parameter edit has set ConfigUpdated.
                mCUS = new CUSScript(this.BarDataProvider, mScriptDefinition.Script, this.CUSDataSeries, this.ScriptState);
            }

            var ret = new List<ConfigParameter>();
            var configvars = mCUS.Interpreter.GetConfigurableParameters();
            for (int i = 0; i < configvars.Length; ++i)
            {
                string configvar = configvars[i];
                var config = mScriptState.GetConfigValue(configvar);

                if (config != null)
                {
                    // The callback reads mCUS through the study when an edit happens, so it flags
                    // whichever script is current then, even after a recompute has replaced this
                    // one.
                    var param = new ScriptingParameter(configvar, mScriptState, () => mCUS.Interpreter.ConfigUpdated = true); //recompute when this parameter is updated
                    // The loop index serves as both ordinals, so parameters keep the order in
                    // which the interpreter lists them.
                    ConfigParameter p = new ConfigParameter(this.Chart, (IConfigurable)this, groupordinal, config.Attr.DisplayName, i, i, param, config.Attr);
                    ret.Add(p);
                }
                else
                    Tracing.ErrorTrace("CustomIndicator.GetExConfigParameters(), Variable id '{0}' not found in script state.", configvar);
            }
            return ret;
        }

        /// <summary>
        /// BarSize only wraps the base BarInterval so it can be configured; Restorable is false for
        /// it.
        /// </summary>
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [UserLevel(ConfigUserLevel.Basic)]
        public BarInterval BarSize { get { return BarInterval; } set { this.BarInterval = value; } }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [UserLevel(ConfigUserLevel.Basic)]
        [DefaultValue("")]
        public string Label
        {
            get
            {
                // An empty custom label and the literal "CUS" both mean no custom label. In that
                // case the loaded script's label is used if it has one, else "CUS". For example,
                // CustomLabel "" with ScriptLabel "Trend" gives "Trend", while CustomLabel "Mine"
                // always gives "Mine".
                if (CustomLabel == string.Empty || CustomLabel == "CUS") //label string
                {
                    if (mScriptDefinition != null && !string.IsNullOrEmpty(mScriptDefinition.ScriptLabel))
                        return mScriptDefinition.ScriptLabel;
                    return "CUS";
                }
                return CustomLabel;
            }
            set
            {
                CustomLabel = value;
                // Notifies listeners of the change after storing it, so the new label is visible
                // when they react.
                OnConfigChanged();
            }
        }

        public override string Id
        {
            get
            {
                // The Id comes from the study's unique id, not from the script ID, so two studies
                // that run the same script keep separate Ids.
                return UniqueId.ToString();
            }
        }

        public override string StudyName
        {
            get
            {
                // The name follows Label, so it changes with the custom label or the script label.
                return Label;
            }
        }

        /// <summary>
        /// Reports how many earlier bars the script needs: the largest aggregation among the
        /// interpreter's functions. With aggregations 14, 20 and 5 it returns 20; with no script or
        /// no functions it returns 0.
        /// </summary>
        public override int PreceedingIntervals
        {
            get
            {
                if (CUS == null)
                    return 0;

                int max = 0;
                foreach (var f in CUS.Interpreter.Functions)
                {
                    max = Math.Max(f.GetAggregation(), max);
                }
                return max;
            }
        }

        /// <summary>
        /// A full recompute runs when there is no script yet or a parameter was edited; otherwise
        /// the existing script advances by itself through Update.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (CUS == null || CUS.Interpreter.ConfigUpdated)
            {
                OnRecomputeStudy();
                return;
            }
            CUS.Update();
        }

        /// <summary>
        /// Looks the definition up again on every recompute, so a script re-registered under the
        /// same ID is picked up.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            //get the referenced script
            this.mScriptDefinition = ScriptRegistry.Instance.GetScript(mScriptID);
            // With no registered script the output is emptied and the script dropped, and removal
            // from the chart is queued through BeginInvoke, so it runs later rather than while
            // this recompute is still on the stack.
            if (mScriptDefinition == null)
            {
                Tracing.ErrorTrace("CustomStudy.OnRecomputeStudy(), Script '{0}' is not registered. Removing the study from the chart.", mScriptID);
                mCUS = null;
                CUSDataSeries.Clear();
                this.Chart.BeginInvoke(new MethodInvoker(() =>
                {
                    this.Chart.RemoveStudy(this);
                }));
                return;
            }

            //compute cus
            var dataprovider = this.BarDataProvider;
            // The series is cleared before the new script is built, so it holds only the output of
            // this run.
            this.CUSDataSeries.Clear();
            // The new script gets the existing shared state, so configured values are kept across
            // the rebuild.
            mCUS = new CUSScript(dataprovider, mScriptDefinition.Script, this.CUSDataSeries, ScriptState);
            mCUS.ReCompute();
            // The flag is cleared only after ReCompute has run, so UpdateRequired and
            // OnUpdateStudy stop asking for a recompute once this one is done.
            mCUS.Interpreter.ConfigUpdated = false;
        }

        protected override void OnResetStudy()
        {
            // Reset empties only the output; the script, its definition and the shared state stay,
            // so the next update can refill the series.
            mData.Clear();
        }

        /// <summary>
        /// Returns one summary per interpreter summary, or none when DisplaySummary is off or no
        /// interpreter exists. The bar used is the one nearest to time, or the last bar when time
        /// is DateTime.MaxValue. Its index in BarData is handed to each summary's text.
        /// </summary>
        public override List<Summary> GetSummaries(System.DateTime time, double? value, bool forceNoVertical)
        {
            var ret = new List<Summary>();
            if (!DisplaySummary)
                return ret;

            if (mCUS != null && mCUS.Interpreter != null)
            {
                IBarDataPoint b = null;
                // An empty BarData leaves b null, which leads to the index -1 branch below.
                if (!BarData.IsEmpty)
                {
                    if (time != DateTime.MaxValue)
                    {
                        b = BarData.GetNearestBar(time);
                    }
                    else
                    {
                        b = BarData.GetLastBar();
                    }
                }

                Color summarycolor = Color.Black;
                if (b != null && mCUS.Data.Count > 0)
                {
                    int barindex = BarData.IndexOf(b);
                    // A time later than the last bar pushes the index past the data. For example,
                    // with the last bar at index 99 and the cursor three intervals after it,
                    // IntervalsBetween gives 3 and barindex becomes 102.
                    if (time < DateTime.MaxValue && time > b.Time && barindex == (BarData.Count - 1))
                    {
                        //time beyond the last bar
                        barindex += Args.IntervalsBetween(b.TradeDate, b.Time, BarData.Market.GetTradeDate(time), time);
                    }
                    foreach (var s in mCUS.Interpreter.Summaries)
                    {
                        string summaryString = s.SummaryConfig.GetSummaryText(barindex);
                        ret.Add(new Summary(summaryString));
                    }
                }
                else
                {
                    // Without a bar or without script output, every summary is asked for index -1
                    // rather than being left out, so the list still has one entry per summary.
                    foreach (var s in mCUS.Interpreter.Summaries)
                    {
                        string summaryString = s.SummaryConfig.GetSummaryText(-1);
                        ret.Add(new Summary(summaryString));
                    }
                }
            }
            return ret;
        }

        #region IDataProvider Members

        /// <summary>
        /// Raised from OnDataSourceUpdated whenever the output series changes.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition
        {
            get
            {
                // Without a script a fallback definition named "CUS" of DataPoint type is
                // returned, so callers always get a definition.
                if (this.mCUS != null)
                    return mCUS.DataDefinition;
                else
                    return new DataDefinition("CUS", typeof(DataPoint));
            }
        }

        public IDataSource Data
        {
            get
            {
                // Always the same series instance, since mData is never reassigned, so a consumer
                // that holds it sees the refilled data after each recompute.
                return CUSDataSeries;
            }
        }


        #endregion

        /// <summary>
        /// Draws one horizontal line across the plot at a single value, and only during the
        /// buffered pass. Every reference is read at index 0. Missing values fall back to weight 1,
        /// black and solid. The pixel row is rounded to a whole number, and a row on or beyond the
        /// top or bottom edge is skipped.
        /// </summary>
        protected void DrawLimitLine(PaintArgs p, NumValueRef limitvalref, NumValueRef lineweightref, ColorValueRef linecolorref, ValueRef linestyleref)
        {
            if (p.IsBuffered)
            {
                var value = limitvalref.GetNumValue(0);
                if (!value.HasValue)
                    return;

                float limitval = (int)Math.Round(p.ValueScale.ValuePosition(value.Value));
                if (limitval <= p.PlotRect.Top)
                    return;
                if (limitval >= p.PlotRect.Bottom)
                    return;
                float weight = lineweightref.GetNumValue(0).HasValue ? (float)lineweightref.GetNumValue(0).Value : 1.0f;
                Color color = linecolorref.GetColorValue(0).HasValue ? linecolorref.GetColorValue(0).Value : Color.Black;
                DashStyle style = DashStyle.Solid;
                // Dash and Dot map to their dash styles; any other LineStyle, or a value that is
                // not a LineStyle, stays solid.
                if (linestyleref.GetValue(0) is LineStyle)
                {
                    switch ((LineStyle)linestyleref.GetValue(0))
                    {
                        case LineStyle.Dash:
                            style = DashStyle.Dash;
                            break;
                        case LineStyle.Dot:
                            style = DashStyle.Dot;
                            break;
                        default:
                            style = DashStyle.Solid;
                            break;
                    }
                }

                // The pen is disposed with the collection, and the graphics state is saved and
                // restored so the smoothing change does not affect later drawing; a failure is
                // traced instead of thrown.
                using (var disposables = new DisposableCollection())
                {
                    var pen = new Pen(color, weight);
                    pen.DashStyle = style;
                    disposables.Add(pen);
                    {
                        var savestate = p.Graphics.Save();
                        try
                        {
                            p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                            p.Graphics.DrawLine(pen, p.PlotRect.Left, limitval, p.PlotRect.Right, limitval);
                        }
                        catch (Exception e)
                        {
                            Tracing.ErrorTrace("CustomStudy.DrawLimitLine(), Render failed. {0}", e);
                        }
                        finally
                        {
                            p.Graphics.Restore(savestate);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Draws a horizontal band between two values, only in the buffered pass. It is skipped
        /// only when both edges lie above the top or both lie below the bottom. An edge inside the
        /// plot gets a line, and the area between them gets a fill when a fill color is set.
        /// </summary>
        protected void DrawRangeMarkers(PaintArgs p, NumValueRef topvalref, NumValueRef bottvalref, NumValueRef lineweightref, ColorValueRef linecolorref, ValueRef linestyleref, ColorValueRef fillcolorref)
        {
            if (p.IsBuffered)
            {
                var topvalue = topvalref.GetNumValue(0);
                var bottvalue = bottvalref.GetNumValue(0);
                if (!topvalue.HasValue || !bottvalue.HasValue)
                    return;

                float topval = (int)Math.Round(p.ValueScale.ValuePosition(topvalue.Value));
                float bottval = (int)Math.Round(p.ValueScale.ValuePosition(bottvalue.Value));
                if (topval <= p.PlotRect.Top && bottval <= p.PlotRect.Top)
                    return;
                if (topval >= p.PlotRect.Bottom && bottval >= p.PlotRect.Bottom)
                    return;

                // The two rows are swapped so that topval is the smaller pixel row. For example,
                // if the top value maps to row 40 and the bottom value to row 20, they become 20
                // and 40, and the fill height below is 20.
                if (topval > bottval)
                {
                    float temp = topval;
                    topval = bottval;
                    bottval = temp;
                }

                float weight = lineweightref.GetNumValue(0).HasValue ? (float)lineweightref.GetNumValue(0).Value : 1.0f;
                Color color = linecolorref.GetColorValue(0).HasValue ? linecolorref.GetColorValue(0).Value : Color.Black;
                // Color.Empty stands for no fill; the check further down uses it.
                Color fillcolor = fillcolorref.GetColorValue(0).HasValue ? fillcolorref.GetColorValue(0).Value : Color.Empty;
                DashStyle style = DashStyle.Solid;
                if (linestyleref.GetValue(0) is LineStyle)
                {
                    switch ((LineStyle)linestyleref.GetValue(0))
                    {
                        case LineStyle.Dash:
                            style = DashStyle.Dash;
                            break;
                        case LineStyle.Dot:
                            style = DashStyle.Dot;
                            break;
                        default:
                            style = DashStyle.Solid;
                            break;
                    }
                }
                using (var disposables = new DisposableCollection())
                {
                    var pen = new Pen(color, weight);
                    pen.DashStyle = style;
                    disposables.Add(pen);

                    var state = p.Graphics.Save();
                    try
                    {
                        p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                        // A band of zero height gets no fill, only its line.
                        if (fillcolor != Color.Empty && topval != bottval)
                        {
                            var brush = new SolidBrush(fillcolor);
                            disposables.Add(brush);
                            p.Graphics.FillRectangle(brush, p.PlotRect.Left, topval, p.PlotRect.Width, bottval - topval);
                        }
                        // Each edge line is drawn only if its row lies inside the plot, so a band
                        // that runs past an edge shows only its visible edge.
                        if (topval >= p.PlotRect.Top && topval <= p.PlotRect.Bottom)
                        {
                            p.Graphics.DrawLine(pen, p.PlotRect.Left, topval, p.PlotRect.Right, topval);
                        }
                        if (bottval >= p.PlotRect.Top && bottval <= p.PlotRect.Bottom)
                        {
                            p.Graphics.DrawLine(pen, p.PlotRect.Left, bottval, p.PlotRect.Right, bottval);
                        }
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("CustomStudy.DrawRangeMarkers(), Render failed. {0}", e);
                    }
                    finally
                    {
                        p.Graphics.Restore(state);
                    }
                }
            }
        }

        /// <summary>
        /// Shorthand for the line plot with segments off, so gaps in the data are bridged.
        /// </summary>
        protected void DrawLinePlot(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ValueRef linestyleref, IDataSource data, DataField field, int offset = 0)
        {
            DrawLinePlot(p, linecolorref, lineweightref, linestyleref, data, field, offset, false);
        }

        /// <summary>
        /// Draws a polyline of one field. Styles are looked up per point, by the CUSValue's
        /// DataIndex, or -1 for other values. The buffered pass draws every visible segment before
        /// the last point. The non-buffered pass draws only the segment that ends at the last
        /// point, and can extend it to the chart's last bar.
        /// </summary>
        protected void DrawLinePlot(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ValueRef linestyleref, IDataSource data, DataField field, int offset, bool segments)
        {
            if (field == null)
            {
                Tracing.ErrorTrace("CustomStudy.DrawLinePlot(), 'field' parameter is null.");
                return;
            }
            if (data == null || data.Count < 2)
                return;

            using (var disposables = new DisposableCollection())
            {
                // Offset shifts the plot by whole intervals. For example, offset 2 with an
                // interval of 8.4 px gives 16.8, rounded to 17 px, added to every x position.
                int plotoffset = (int)Math.Round(offset * p.TimeScale.IntervalSize, 0);
                IDataSourceValue lastpt = data.GetLastItem();
                TimeRange plotrange = p.PlotRange;
                if (offset != 0)
                {
                    // The time range is widened by the offset so that points shifted into view
                    // from outside the plain range are still read.
                    plotrange = plotrange.Expanded(p.TimeScale.GetPlotTimeRange(offset));
                }
                if (p.IsBuffered)
                {
                    IDataSourceValue lastpoint = null;
                    foreach (IDataSourceValue currentpoint in data.GetPointsBetween(plotrange, RangeType.Intersection))
                    {
                        // The last point of the series is left to the non-buffered pass, which
                        // also redraws it as it changes.
                        if (currentpoint.Time == lastpt.Time)
                        {
                            //skip live update for now
                            break;
                        }

                        // The first visible point only starts the polyline; a segment needs two
                        // points.
                        if (lastpoint == null)
                        {
                            lastpoint = currentpoint;
                            continue;
                        }

                        int index = -1;
                        CUSScript.CUSValue cusvalue = currentpoint as CUSScript.CUSValue;
                        if (cusvalue != null)
                        {
                            index = cusvalue.DataIndex;
                        }
                        float weight = 1.0f;
                        var wfr = lineweightref.GetNumValue(index);
                        if (wfr.HasValue)
                        {
                            weight = (float)wfr.Value;
                        }
                        DashStyle style = DashStyle.Solid;
                        var lo = linestyleref.GetValue(index);
                        if (lo is LineStyle)
                        {
                            switch ((LineStyle)lo)
                            {
                                case LineStyle.Dash:
                                    style = DashStyle.Dash;
                                    break;
                                case LineStyle.Dot:
                                    style = DashStyle.Dot;
                                    break;
                                default:
                                    style = DashStyle.Solid;
                                    break;
                            }
                        }
                        Pen pen = Pens.Black;
                        var color = linecolorref.GetColorValue(index);
                        if (color.HasValue)
                            pen = p.GC.GetPen(color.Value, weight, style);

                        // A segment is drawn only when both ends have a value. It is also
                        // registered as a line region, alongside the drawn line.
                        var lastvalue = (double?)field.GetFieldValue(lastpoint);
                        var currentvalue = (double?)field.GetFieldValue(currentpoint);
                        if (lastvalue.HasValue && currentvalue.HasValue)
                        {
                            int lpos = 0, cpos = 0, lvalpos = 0, cvalpos = 0;
                            try
                            {
                                lpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0) + plotoffset;
                                cpos = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0) + plotoffset;
                                lvalpos = (int)Math.Round(p.ValueScale.ValuePosition(lastvalue.Value), 0);
                                cvalpos = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue.Value), 0);
                                p.Graphics.DrawLine(pen, lpos, lvalpos, cpos, cvalpos);
                                RegisterObjectRegion
                                (
                                    new Util.LineRegion(lpos, lvalpos, cpos, cvalpos)
                                );
                            }
                            catch (Exception e)
                            {
                                Tracing.ErrorTrace("CustomStudy.DrawLinePlot(), Rendering error. (line: (tppos1: {1}, valpos1: {2}) to (tpos2: {3}, valpos2: {4})), {0}", e, lpos, lvalpos, cpos, cvalpos);
                            }

                        }

                        // When segments is false, a point without a value does not replace
                        // lastpoint, so the line jumps the gap. When it is true the gap breaks the
                        // line. With values 5, null, 7: false draws one segment from 5 to 7, true
                        // draws nothing.
                        if (currentvalue.HasValue || segments)
                        {
                            lastpoint = currentpoint;
                        }
                    }
                }
                else
                {
                    // The non-buffered pass needs only the final segment, from the point before
                    // the last one to the last one.
                    IDataSourceValue lastpoint = data.GetLastItem();
                    IDataSourceValue previouspoint = data.GetPreceedingItem(lastpoint.Time);
                    // Without segments the search goes back past points without a value, so the
                    // last segment still connects to the last point that had one.
                    if (!segments)
                    {
                        //to be able to see the plot, go backwards until we find a non-empty data point
                        while (previouspoint != null && !((double?)field.GetFieldValue(previouspoint)).HasValue)
                        {
                            previouspoint = data.GetPreceedingItem(previouspoint.Time);
                        }
                    }

                    if (previouspoint != null)
                    {
                        TimeRange range = new TimeRange(previouspoint.Time, lastpoint.Time);
                        // The final segment is drawn only if its time span reaches into the
                        // visible range.
                        if (plotrange.Intersects(range))
                        {
                            int index = -1;
                            CUSScript.CUSValue cusvalue = lastpoint as CUSScript.CUSValue;
                            if (cusvalue != null)
                            {
                                index = cusvalue.DataIndex;
                            }
                            float weight = 1.0f;
                            var wfr = lineweightref.GetNumValue(index);
                            if (wfr.HasValue)
                            {
                                weight = (float)wfr.Value;
                            }
                            DashStyle style = DashStyle.Solid;
                            var lo = linestyleref.GetValue(index);
                            if (lo is LineStyle)
                            {
                                switch ((LineStyle)lo)
                                {
                                    case LineStyle.Dash:
                                        style = DashStyle.Dash;
                                        break;
                                    case LineStyle.Dot:
                                        style = DashStyle.Dot;
                                        break;
                                    default:
                                        style = DashStyle.Solid;
                                        break;
                                }
                            }
                            Pen pen = Pens.Black;
                            var color = linecolorref.GetColorValue(index);
                            if (color.HasValue)
                                pen = p.GC.GetPen(color.Value, weight, style);
                            // Both x positions carry the same offset as the buffered pass, so the
                            // final segment lines up with the rest of the line.
                            int ppos = (int)Math.Round(p.TimeScale.GetTimePosition(previouspoint.Time), 0) + plotoffset;
                            int lpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0) + plotoffset;
                            var pvalue = (double?)field.GetFieldValue(previouspoint);
                            var lvalue = (double?)field.GetFieldValue(lastpoint);
                            if (pvalue.HasValue && lvalue.HasValue)
                            {
                                int pvalpos = (int)Math.Round(p.ValueScale.ValuePosition(pvalue.Value), 0);
                                int lvalpos = (int)Math.Round(p.ValueScale.ValuePosition(lvalue.Value), 0);
                                p.Graphics.DrawLine(pen, ppos, pvalpos, lpos, lvalpos);
                                RegisterObjectRegion
                                (
                                    new Util.LineRegion(ppos, pvalpos, lpos, lvalpos)
                                );
                            }
                        }
                    }

                    // When the study's interval differs from the chart's and the chart has bars
                    // after the last script point, that point's value is carried on flat to the
                    // chart's last bar time. This happens only if the value is present.
                    if (!BarInterval.Equals(p.ChartInterval) && p.LastBarTime > lastpoint.Time && ((double?)field.GetFieldValue(lastpoint)).HasValue)
                    {
                        //enloarge last cus point to chart edge
                        int index = -1;
                        CUSScript.CUSValue cusvalue = lastpoint as CUSScript.CUSValue;
                        if (cusvalue != null)
                        {
                            index = cusvalue.DataIndex;
                        }
                        float weight = 1.0f;
                        var wfr = lineweightref.GetNumValue(index);
                        if (wfr.HasValue)
                        {
                            weight = (float)wfr.Value;
                        }
                        DashStyle style = DashStyle.Solid;
                        var lo = linestyleref.GetValue(index);
                        if (lo is LineStyle)
                        {
                            switch ((LineStyle)lo)
                            {
                                case LineStyle.Dash:
                                    style = DashStyle.Dash;
                                    break;
                                case LineStyle.Dot:
                                    style = DashStyle.Dot;
                                    break;
                                default:
                                    style = DashStyle.Solid;
                                    break;
                            }
                        }
                        Pen pen = Pens.Black;
                        var color = linecolorref.GetColorValue(index);
                        if (color.HasValue)
                            pen = p.GC.GetPen(color.Value, weight, style);
                        int lpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0) + plotoffset;
                        int cpos = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0) + plotoffset;
                        // A direct cast from the field value. The enclosing check skips a null
                        // last value, as this block has no try around it.
                        double value = (double)field.GetFieldValue(lastpoint);
                        int valpos = (int)Math.Round(p.ValueScale.ValuePosition(value), 0);
                        p.Graphics.DrawLine(pen, lpos, valpos, cpos, valpos);
                        RegisterObjectRegion
                        (
                            new Util.LineRegion(lpos, valpos, cpos, valpos)
                        );
                    }
                }
            }
        }

        /// <summary>
        /// Variant that draws everything in the non-buffered pass and nothing in the buffered one.
        /// It covers the whole visible range, including the last point, with no offset, and then
        /// applies the same flat extension to the chart's last bar.
        /// </summary>
        protected void DrawLinePlotNB(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ValueRef linestyleref, IDataSource data, DataField field, bool segments)
        {
            if (p.IsBuffered)
            {
                return;
            }
            else if (field == null)
            {
                Tracing.ErrorTrace("CustomStudy.DrawLinePlot(), 'field' parameter is null.");
                return;
            }
            if (data == null || data.Count < 2)
                return;

            using (new DisposableCollection())
            {
                TimeRange plotrange = p.PlotRange;
                IDataSourceValue lastpoint = null;
                IDataSourceValue lastpt = data.GetLastItem();
                // Unlike DrawLinePlot there is no break at the last point, because this pass is
                // the only one that draws.
                foreach (IDataSourceValue currentpoint in data.GetPointsBetween(plotrange, RangeType.Intersection))
                {
                    if (lastpoint == null)
                    {
                        lastpoint = currentpoint;
                        continue;
                    }

                    int index = -1;
                    CUSScript.CUSValue cusvalue = currentpoint as CUSScript.CUSValue;
                    if (cusvalue != null)
                    {
                        index = cusvalue.DataIndex;
                    }
                    float weight = 1.0f;
                    var wfr = lineweightref.GetNumValue(index);
                    if (wfr.HasValue)
                    {
                        weight = (float)wfr.Value;
                    }
                    DashStyle style = DashStyle.Solid;
                    var lo = linestyleref.GetValue(index);
                    if (lo is LineStyle)
                    {
                        switch ((LineStyle)lo)
                        {
                            case LineStyle.Dash:
                                style = DashStyle.Dash;
                                break;
                            case LineStyle.Dot:
                                style = DashStyle.Dot;
                                break;
                            default:
                                style = DashStyle.Solid;
                                break;
                        }
                    }
                    Pen pen = Pens.Black;
                    var color = linecolorref.GetColorValue(index);
                    if (color.HasValue)
                        pen = p.GC.GetPen(color.Value, weight, style);

                    var lastvalue = (double?)field.GetFieldValue(lastpoint);
                    var currentvalue = (double?)field.GetFieldValue(currentpoint);
                    if (lastvalue.HasValue && currentvalue.HasValue)
                    {
                        int lpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);
                        int cpos = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                        int lvalpos = (int)Math.Round(p.ValueScale.ValuePosition(lastvalue.Value), 0);
                        int cvalpos = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue.Value), 0);
                        p.Graphics.DrawLine(pen, lpos, lvalpos, cpos, cvalpos);
                        RegisterObjectRegion
                        (
                            new Util.LineRegion(lpos, lvalpos, cpos, cvalpos)
                        );
                    }

                    // Same gap rule as in DrawLinePlot: without segments, points with no value are
                    // bridged.
                    if (currentvalue.HasValue || segments)
                    {
                        lastpoint = currentpoint;
                    }
                }

                // Extends the last point of the series flat to the chart's last bar time when the
                // intervals differ and the value is present, the same way DrawLinePlot does.
                if (!BarInterval.Equals(p.ChartInterval) && p.LastBarTime > lastpt.Time && ((double?)field.GetFieldValue(lastpt)).HasValue)
                {
                    //enloarge last cus point to chart edge
                    int index = -1;
                    CUSScript.CUSValue cusvalue = lastpt as CUSScript.CUSValue;
                    if (cusvalue != null)
                    {
                        index = cusvalue.DataIndex;
                    }
                    float weight = 1.0f;
                    var wfr = lineweightref.GetNumValue(index);
                    if (wfr.HasValue)
                    {
                        weight = (float)wfr.Value;
                    }
                    DashStyle style = DashStyle.Solid;
                    var lo = linestyleref.GetValue(index);
                    if (lo is LineStyle)
                    {
                        switch ((LineStyle)lo)
                        {
                            case LineStyle.Dash:
                                style = DashStyle.Dash;
                                break;
                            case LineStyle.Dot:
                                style = DashStyle.Dot;
                                break;
                            default:
                                style = DashStyle.Solid;
                                break;
                        }
                    }
                    Pen pen = Pens.Black;
                    var color = linecolorref.GetColorValue(index);
                    if (color.HasValue)
                        pen = p.GC.GetPen(color.Value, weight, style);
                    int lpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpt.Time), 0);
                    int cpos = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                    double value = (double)field.GetFieldValue(lastpt);
                    int valpos = (int)Math.Round(p.ValueScale.ValuePosition(value), 0);
                    p.Graphics.DrawLine(pen, lpos, valpos, cpos, valpos);
                    RegisterObjectRegion
                    (
                        new Util.LineRegion(lpos, valpos, cpos, valpos)
                    );
                }
            }
        }

        /// <summary>
        /// Divides the points between the two passes. Buffered gets every visible point except
        /// those whose time equals the last item's time; non-buffered gets just the last item,
        /// which is not checked against the visible range.
        /// </summary>
        List<IDataSourceValue> GetPlotPoints(PaintArgs p, IDataSource data)
        {
            var ret = new List<IDataSourceValue>();
            if (p.IsBuffered)
            {
                IDataSourceValue lastpt = data.GetLastItem();
                foreach (IDataSourceValue currentpoint in data.GetPointsBetween(p.PlotRange, RangeType.Intersection))
                {
                    if (currentpoint.Time != lastpt.Time)
                    {
                        ret.Add(currentpoint);
                    }
                }
            }
            else
            {
                var lastpoint = data.GetLastItem();
                if (lastpoint != null)
                {
                    ret.Add(lastpoint);
                }
            }
            return ret;
        }

        /// <summary>
        /// Draws one vertical bar per point, from zero to the value. Width, border and fill are
        /// looked up per point, and a zero line is drawn after all bars. Points without a value are
        /// skipped.
        /// </summary>
        protected void DrawHistogramPlot(PaintArgs p, ColorValueRef bordercolorref, ColorValueRef fillcolorref, IDataSource data, DataField field, NumValueRef barwref)
        {
            if (data == null || data.Count < 1)
                return;
            var pts = GetPlotPoints(p, data);

            using (var disposables = new DisposableCollection())
            {
                // The base width is the interval size rounded up to an odd number of pixels, so a
                // bar can be centred on its x pixel. IntervalSize 5.5 gives 6 and then 7; 6.2
                // gives 7, which stays 7.
                float barw = (int)Math.Ceiling(p.TimeScale.IntervalSize);
                barw += barw % 2 == 0 ? 1 : 0;
                for (int i = 0; i < pts.Count; ++i)
                {
                    var currentpoint = pts[i];

                    var currentvalue = (double?)field.GetFieldValue(currentpoint);
                    if (!currentvalue.HasValue)
                        continue;

                    int index = -1;
                    CUSScript.CUSValue cusvalue = currentpoint as CUSScript.CUSValue;
                    if (cusvalue != null)
                    {
                        index = cusvalue.DataIndex;
                    }
                    float width = 1.0f;
                    var w = barwref.GetNumValue(index);
                    if (w.HasValue)
                    {
                        width = (float)w.Value;
                    }

                    // The per-point factor scales the base width. One is subtracted before
                    // halving, so xv1 to xv2 covers width1 pixels with both edges counted: width1
                    // 7 at x=100 gives 97 to 103.
                    float width1 = width * barw;
                    float halfwidth1 = (width1 - 1) / 2;

                    Pen pen = Pens.Black;
                    var cv = bordercolorref.GetColorValue(index);
                    if (cv.HasValue)
                    {
                        pen = p.GC.GetPen(cv.Value, 1f);
                    }

                    Brush brush = Brushes.Transparent;
                    var cvv = fillcolorref.GetColorValue(index);
                    // A transparent fill color keeps the transparent default brush instead of
                    // asking GC for one.
                    if (cvv.HasValue && cvv != Color.Transparent)
                    {
                        brush = p.GC.GetBrush(cvv.Value);
                    }

                    float x = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                    // For a positive value yv1 is the value's row and yv2 the zero row; for a
                    // negative value it is the other way round, so both cases span from zero to
                    // the value.
                    int yv1 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue >= 0 ? currentvalue.Value : 0), 0);
                    int yv2 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue >= 0 ? 0 : currentvalue.Value), 0);

                    // Bars 2 px or wider are filled. From 3 px they also get side borders and a
                    // cap at the value end: the yv1 edge for positive values, the yv2 edge for
                    // negative ones. Narrower bars become a single line in the fill color.
                    if (width1 >= 2)
                    {
                        var xv1 = (int)Math.Round(x - halfwidth1, 0);
                        var xv2 = (int)Math.Round(x + halfwidth1, 0);

                        p.Graphics.FillRectangle(brush, xv1, yv1, xv2 - xv1, yv2 - yv1);
                        if (width1 >= 3)
                        {
                            p.Graphics.DrawLine(pen, xv1, yv1, xv1, yv2);
                            p.Graphics.DrawLine(pen, xv2, yv1, xv2, yv2);
                            p.Graphics.DrawLine(pen, xv1, currentvalue >= 0 ? yv1 : yv2, xv2, currentvalue >= 0 ? yv1 : yv2);
                        }
                    }
                    else
                    {
                        Pen linepen = Pens.Black;
                        if (cvv.HasValue)
                        {
                            linepen = p.GC.GetPen(cvv.Value, 1f);
                        }
                        p.Graphics.DrawLine(linepen, x, yv1, x, yv2);
                    }
                }
                // The zero line is drawn last, so it lies over the bars.
                this.DrawZeroLine(p, 0);
            }
        }

        /// <summary>
        /// Draws a marker per point. Defaults are a circle of size 7, black 1 px border and
        /// transparent fill, replaced by per-point values where present. ClearHitCache runs only at
        /// the start of the buffered pass. A value missing at a point means no marker there.
        /// </summary>
        protected void DrawPointPlot(PaintArgs p, ValueRef pointstyleref, NumValueRef pointszref, ColorValueRef bordercolorref, ColorValueRef fillcolorref, IDataSource data, DataField field, int offset = 0)
        {
            if (field == null)
            {
                Tracing.ErrorTrace("CustomStudy.DrawPointPlot(), 'field' parameter is null.");
                return;
            }

            if (p.IsBuffered)
            {
                ClearHitCache();
            }

            // Nothing is drawn when the visible range is empty or the series has no points.
            if (p.PlotRange.IsEmpty || data.Count == 0)
                return;

            var state = p.Graphics.Save();
            try
            {
                using (var disposables = new DisposableCollection())
                {
                    var lastpt = data.GetLastItem();
                    if (p.IsBuffered)
                    {
                        //SHOW BUFFERED PLOT
                        foreach (IDataSourceValue currentpoint in data.GetPointsBetween(p.PlotRange, RangeType.Intersection))
                        {
                            int index = -1;
                            CUSScript.CUSValue cusvalue = currentpoint as CUSScript.CUSValue;
                            if (cusvalue != null)
                            {
                                index = cusvalue.DataIndex;
                            }

                            float pointsize = 7.0f;
                            var ptsz = pointszref.GetNumValue(index);
                            if (ptsz.HasValue)
                            {
                                pointsize = (float)ptsz.Value;
                            }

                            PointStyle pointstyle = PointStyle.Circle;
                            var ptst = pointstyleref.GetValue(index);
                            if (ptst is PointStyle)
                            {
                                pointstyle = (PointStyle)ptst;
                            }

                            Pen pen = Pens.Black;
                            var cv = bordercolorref.GetColorValue(index);
                            if (cv.HasValue)
                            {
                                pen = p.GC.GetPen(cv.Value, 1f);
                            }

                            Brush brush = Brushes.Transparent;
                            var cvv = fillcolorref.GetColorValue(index);
                            if (cvv.HasValue)
                            {
                                brush = p.GC.GetBrush(cvv.Value);
                            }

                            // The style lookups above run before this check, but the break is by
                            // reference, so the last point is left for the non-buffered pass.
                            if (currentpoint == lastpt)
                                break;

                            int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                            var currentvalue = (double?)field.GetFieldValue(currentpoint);
                            if (currentvalue.HasValue)
                            {
                                int volposcurrent = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue.Value), 0);
                                this.DrawPoint(p, pointstyle, pointsize, new PointF(xposcurrent, volposcurrent), pen, brush);
                            }
                        }
                    }
                    else
                    {
                        //SHOW NON-BUFFERED PLOT
                        TimeRange range = new TimeRange(lastpt.Time, lastpt.Time);
                        if (p.PlotRange.Intersects(range))
                        {
                            int index = -1;
                            CUSScript.CUSValue cusvalue = lastpt as CUSScript.CUSValue;
                            if (cusvalue != null)
                            {
                                index = cusvalue.DataIndex;
                            }

                            float pointsize = 7.0f;
                            var ptsz = pointszref.GetNumValue(index);
                            if (ptsz.HasValue)
                            {
                                pointsize = (float)ptsz.Value;
                            }

                            PointStyle pointstyle = PointStyle.Circle;
                            var ptst = pointstyleref.GetValue(index);
                            if (ptst is PointStyle)
                            {
                                pointstyle = (PointStyle)ptst;
                            }

                            Pen pen = Pens.Black;
                            var cv = bordercolorref.GetColorValue(index);
                            if (cv.HasValue)
                            {
                                pen = p.GC.GetPen(cv.Value, 1f);
                            }

                            Brush brush = Brushes.Transparent;
                            var cvv = fillcolorref.GetColorValue(index);
                            if (cvv.HasValue)
                            {
                                brush = p.GC.GetBrush(cvv.Value);
                            }

                            int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(lastpt.Time), 0);
                            var currentvalue = (double?)field.GetFieldValue(lastpt);
                            if (currentvalue.HasValue)
                            {
                                int volposcurrent = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue.Value), 0);
                                this.DrawPoint(p, pointstyle, pointsize, new PointF(xposcurrent, volposcurrent), pen, brush);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("CustomStudy.DrawPointPlot(), Render error. {0}", e);
            }
            finally
            {
                // Restoring in finally undoes any changes DrawPoint makes to the graphics state,
                // even after a render error.
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Draws a staircase. Each value is held as a horizontal line from half an interval left of
        /// its point to half an interval left of the next point, and a vertical riser joins the
        /// previous value. With 10 px intervals, a point at x=100 at row 50 followed by one at
        /// x=110 at row 40 gives a horizontal at row 50 from x=95 to 105 and a riser at x=105 from
        /// 50 to 40.
        /// </summary>
        protected void DrawStepPlot(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ValueRef linestyleref, IDataSource data, DataField field)
        {
            if (field == null)
            {
                Tracing.ErrorTrace("CustomStudy.DrawStepPlot(), 'field' parameter is null.");
                return;
            }
            if (data == null || data.Count == 0)
                return;

            float barw = p.TimeScale.IntervalSize;
            float barw2 = barw / 2;
            DateTime lastbartime = p.TimeScale.LastBarTime;
            using (var disposables = new DisposableCollection())
            {
                if (p.IsBuffered)
                {
                    IDataSourceValue lastpoint = null;
                    IDataSourceValue lastpt = data.GetLastItem();
                    // lastDrawn only feeds the trace line after the loop.
                    DateTime lastDrawn = DateTime.MinValue;
                    foreach (IDataSourceValue currentpoint in data.GetPointsBetween(p.PlotRange, RangeType.Intersection))
                    {
                        if (currentpoint.Time == lastpt.Time)
                        {
                            //skip live update for now
                            break;
                        }

                        int index = -1;
                        CUSScript.CUSValue cusvalue = currentpoint as CUSScript.CUSValue;
                        if (cusvalue != null)
                        {
                            index = cusvalue.DataIndex;
                        }
                        float weight = 1.0f;
                        var wfr = lineweightref.GetNumValue(index);
                        if (wfr.HasValue)
                        {
                            weight = (float)wfr.Value;
                        }
                        DashStyle style = DashStyle.Solid;
                        var lo = linestyleref.GetValue(index);
                        if (lo is LineStyle)
                        {
                            switch ((LineStyle)lo)
                            {
                                case LineStyle.Dash:
                                    style = DashStyle.Dash;
                                    break;
                                case LineStyle.Dot:
                                    style = DashStyle.Dot;
                                    break;
                                default:
                                    style = DashStyle.Solid;
                                    break;
                            }
                        }
                        Pen pen = Pens.Black;
                        var color = linecolorref.GetColorValue(index);
                        if (color.HasValue)
                            pen = p.GC.GetPen(color.Value, weight, style);

                        lastDrawn = currentpoint.Time;

                        if (lastpoint != null)
                        {
                            int xpos1 = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);
                            int xpos = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);

                            double value1;
                            double value2;
                            // A riser is drawn only when both the previous and the current point
                            // yield a number.
                            if (field.TryGetDoubleValue(lastpoint, out value1)
                                && field.TryGetDoubleValue(currentpoint, out value2))
                            {
                                int valpos1 = (int)Math.Round(p.ValueScale.ValuePosition(value1), 0);
                                int valpos2 = (int)Math.Round(p.ValueScale.ValuePosition(value2), 0);
                                p.Graphics.DrawLine(pen, xpos - barw2, valpos1, xpos - barw2, valpos2);
                                RegisterObjectRegion
                                (
                                    new Util.LineFRegion(xpos - barw2, valpos1, xpos - barw2, valpos2)
                                );
                            }
                        }

                        // The horizontal runs to the next point in the series even if that point
                        // is outside the view or is the live last point, so the step ends where
                        // the next riser starts.
                        var nextpoint = data.GetNextItem(currentpoint.Time);
                        if (nextpoint != null)
                        {
                            int xpos = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                            int xpos2 = (int)Math.Round(p.TimeScale.GetTimePosition(nextpoint.Time), 0);

                            double value;
                            if (field.TryGetDoubleValue(currentpoint, out value))
                            {
                                int valpos = (int)Math.Round(p.ValueScale.ValuePosition(value), 0);
                                p.Graphics.DrawLine(pen, xpos - barw2, valpos, xpos2 - barw2, valpos);
                                RegisterObjectRegion
                                (
                                    new Util.LineFRegion(xpos - barw2, valpos, xpos2 - barw2, valpos)
                                );
                            }
                        }
                        else
                        {
                            // With no next point the horizontal is one interval wide, centred on
                            // the point.
                            int xpos = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);

                            double value;
                            if (field.TryGetDoubleValue(currentpoint, out value))
                            {
                                int valpos = (int)Math.Round(p.ValueScale.ValuePosition(value), 0);
                                p.Graphics.DrawLine(pen, xpos - barw2, valpos, xpos + barw2, valpos);
                                RegisterObjectRegion
                                (
                                    new Util.LineFRegion(xpos - barw2, valpos, xpos + barw2, valpos)
                                );
                            }
                        }
                        // lastpoint moves on even when the value could not be read, so that point
                        // leaves a gap rather than being bridged.
                        lastpoint = currentpoint;
                    }
                    Tracing.Trace("CustomStudy.DrawStepPlot(), Buffered, LastDrawn: {0}, lastpt: {1}", lastDrawn, lastpt.Time);
                }
                else
                {
                    // The non-buffered pass draws the riser into the last point and its
                    // horizontal, styled by the last point's index.
                    IDataSourceValue lastpoint = data.GetLastItem();
                    IDataSourceValue previouspoint = data.GetPreceedingItem(lastpoint.Time);
                    int index = -1;
                    CUSScript.CUSValue cusvalue = lastpoint as CUSScript.CUSValue;
                    if (cusvalue != null)
                    {
                        index = cusvalue.DataIndex;
                    }
                    float weight = 1.0f;
                    var wfr = lineweightref.GetNumValue(index);
                    if (wfr.HasValue)
                    {
                        weight = (float)wfr.Value;
                    }
                    DashStyle style = DashStyle.Solid;
                    var lo = linestyleref.GetValue(index);
                    if (lo is LineStyle)
                    {
                        switch ((LineStyle)lo)
                        {
                            case LineStyle.Dash:
                                style = DashStyle.Dash;
                                break;
                            case LineStyle.Dot:
                                style = DashStyle.Dot;
                                break;
                            default:
                                style = DashStyle.Solid;
                                break;
                        }
                    }
                    Pen pen = Pens.Black;
                    var color = linecolorref.GetColorValue(index);
                    if (color.HasValue)
                        pen = p.GC.GetPen(color.Value, weight, style);

                    if (previouspoint != null)
                    {
                        TimeRange range = new TimeRange(previouspoint.Time, lastpoint.Time);
                        if (p.PlotRange.Intersects(range))
                        {
                            int xpos1 = (int)Math.Round(p.TimeScale.GetTimePosition(previouspoint.Time), 0);
                            int xpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);

                            double value1;
                            double value2;
                            if (field.TryGetDoubleValue(previouspoint, out value1)
                                && field.TryGetDoubleValue(lastpoint, out value2))
                            {
                                int valpos1 = (int)Math.Round(p.ValueScale.ValuePosition(value1), 0);
                                int valpos2 = (int)Math.Round(p.ValueScale.ValuePosition(value2), 0);
                                p.Graphics.DrawLine(pen, xpos - barw2, valpos1, xpos - barw2, valpos2);
                                RegisterObjectRegion
                                (
                                    new Util.LineFRegion(xpos - barw2, valpos1, xpos - barw2, valpos2)
                                );
                            }
                        }
                    }

                    // If the chart has bars after the last point, that point's value runs from
                    // half an interval before it to half an interval after the chart's last bar;
                    // otherwise it gets a single interval centred on it.
                    if (lastbartime > lastpoint.Time)
                    {
                        int xpos1 = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);
                        int xpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastbartime), 0);

                        double value;
                        if (field.TryGetDoubleValue(lastpoint, out value))
                        {
                            int valpos = (int)Math.Round(p.ValueScale.ValuePosition(value), 0);
                            p.Graphics.DrawLine(pen, xpos1 - barw2, valpos, xpos + barw2, valpos);
                            RegisterObjectRegion
                            (
                                new Util.LineFRegion(xpos1 - barw2, valpos, xpos + barw2, valpos)
                            );
                        }
                    }
                    else
                    {
                        int xpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);

                        double value;
                        if (field.TryGetDoubleValue(lastpoint, out value))
                        {
                            int valpos = (int)Math.Round(p.ValueScale.ValuePosition(value), 0);
                            p.Graphics.DrawLine(pen, xpos - barw2, valpos, xpos + barw2, valpos);
                            RegisterObjectRegion
                            (
                                new Util.LineFRegion(xpos - barw2, valpos, xpos + barw2, valpos)
                            );
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fills the area between the curve and the centre value, but only where the curve lies
        /// outside the band between the overbought and oversold values. It then draws the two
        /// threshold lines with ovrpen when one is given, a zero line at the centre row, and
        /// finally the curve itself, above the fill. The crest color is read once, at index 0.
        /// </summary>
        protected void DrawWavecrestPlot(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ValueRef linestyleref, ColorValueRef crestcolorref, Pen ovrpen, IDataSource data, DataField field, double centervalue, double ovrboughtvalue, double ovrsoldvalue)
        {
            if (data == null || data.Count < 2)
                return;

            var state = p.Graphics.Save();
            try
            {
                using (var disposables = new DisposableCollection())
                {
                    IDataSourceValue lastpoint = null;
                    IDataSourceValue lastpt = data.GetLastItem();
                    Color? crestcolor = crestcolorref.GetColorValue(0);
                    List<IDataSourceValue> pts = new List<IDataSourceValue>();
                    // Points for the fill are gathered only when a crest color is set: in the
                    // buffered pass every visible point except the last item, in the non-buffered
                    // pass the preceding point and the last one.
                    if (crestcolor.HasValue)
                    {
                        if (p.IsBuffered)
                        {
                            foreach (IDataSourceValue currentpoint in data.GetPointsBetween(p.PlotRange, RangeType.Intersection))
                            {
                                if (currentpoint != lastpt)
                                {
                                    pts.Add(currentpoint);
                                }
                            }
                        }
                        else
                        {
                            lastpoint = data.GetPreceedingItem(lastpt.Time);
                            if (lastpoint != null)
                            {
                                pts.Add(lastpoint);
                                // lastpoint is reset so the path loop below starts fresh from the
                                // first gathered point.
                                lastpoint = null;
                                pts.Add(lastpt);
                            }
                        }
                    }

                    int posc = (int)Math.Round(p.ValueScale.ValuePosition(centervalue), 0);
                    int posh = (int)Math.Round(p.ValueScale.ValuePosition(ovrboughtvalue), 0);
                    int posl = (int)Math.Round(p.ValueScale.ValuePosition(ovrsoldvalue), 0);


                    var plotstate = p.Graphics.Save();
                    try
                    {
                        var brush = new SolidBrush(crestcolor.Value);
                        disposables.Add(brush);
                        // The clip is the plot area minus the rows from posh to posl. With posh 80
                        // and posl 160, the fill shows only above row 80 and from row 160 down.
                        p.Graphics.SetClip(p.PlotRect, CombineMode.Replace);
                        p.Graphics.SetClip(new Rectangle((int)p.PlotRect.Left, posh, (int)p.PlotRect.Width, posl - posh), CombineMode.Exclude);
                        // The path rises from the centre row to the first value, follows each
                        // valued point and returns to the centre row at the last x, so with
                        // Winding fill it covers the area between curve and centre.
                        GraphicsPath path = new GraphicsPath(FillMode.Winding);
                        foreach (var currentpoint in pts)
                        {
                            var currentvalue = (double?)field.GetFieldValue(currentpoint);
                            if (currentvalue.HasValue)
                            {
                                if (lastpoint == null)
                                {
                                    lastpoint = currentpoint;
                                    int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                                    int volposcurrent = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue.Value), 0);
                                    path.AddLine(xposcurrent, posc, xposcurrent, volposcurrent);
                                }
                                else
                                {
                                    double lastvalue = lastpoint != null ? (double)field.GetFieldValue(lastpoint) : 0;
                                    int xposlast = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);
                                    int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                                    int volposlast = (int)Math.Round(p.ValueScale.ValuePosition(lastvalue), 0);
                                    int volposcurrent = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue.Value), 0);
                                    path.AddLine(xposlast, volposlast, xposcurrent, volposcurrent);
                                    lastpoint = currentpoint;
                                }
                            }
                        }
                        // The closing line is added only when at least one point had a value, so
                        // an all-empty set of points fills nothing.
                        if (lastpoint != null)
                        {
                            double lastvalue = lastpoint != null ? (double)field.GetFieldValue(lastpoint) : 0;
                            int lastvolpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastpoint.Time), 0);
                            int histbasepos = (int)Math.Round(p.ValueScale.ValuePosition(lastvalue), 0);
                            path.AddLine(lastvolpos, histbasepos, lastvolpos, posc);
                            p.Graphics.FillPath(brush, path);
                        }
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Render error. {0}", e);
                    }
                    finally
                    {
                        p.Graphics.Restore(plotstate);
                    }

                    // Threshold and zero lines use their own saved state, so the clip set for the
                    // fill no longer applies to them.
                    var hlstate = p.Graphics.Save();
                    try
                    {
                        p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                        if (ovrpen != null)
                        {
                            p.Graphics.DrawLine(ovrpen, p.PlotRect.Left, (float)posh, p.PlotRect.Right, (float)posh);
                            p.Graphics.DrawLine(ovrpen, p.PlotRect.Left, (float)posl, p.PlotRect.Right, (float)posl);
                        }

                        this.DrawZeroLine(p, posc);
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Render error. {0}", e);
                    }
                    finally
                    {
                        p.Graphics.Restore(hlstate);
                    }

                    // The curve is drawn with DrawLinePlot, which makes its own buffered and
                    // non-buffered split, so it stays in step with the other line plots.
                    DrawLinePlot(p, linecolorref, lineweightref, linestyleref, data, field, 0);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Painting error. {0}", e.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Fills between two band fields, using two colors, and then draws each band as a solid
        /// line. Opacity is clamped to 0 to 100 and multiplied by 2.5, giving an alpha of 0 to 250;
        /// 40 gives 100. With no opacity, 30 is used as the alpha directly, without scaling.
        /// </summary>
        protected void DrawRibbonPlot(PaintArgs p, ColorValueRef linecolor1, ColorValueRef linecolor2, NumValueRef lineweightref, NumValueRef fillopacity, IDataSource data, DataField bandfield1, DataField bandfield2)
        {
            if (data == null || data.Count < 2)
                return;

            var state = p.Graphics.Save();
            try
            {
                using (var disposables = new DisposableCollection())
                {
                    IDataSourceValue lastpoint = null;
                    IDataSourceValue lastpt = data.GetLastItem();
                    Color? color1 = linecolor1.GetColorValue(0);
                    Color? color2 = linecolor2.GetColorValue(0);
                    double? fopacity = fillopacity.GetNumValue(0);
                    if (!fopacity.HasValue)
                        fopacity = 30;
                    else
                        fopacity = 2.5 * Math.Min(100, Math.Max(0, fopacity.Value));
                    List<IDataSourceValue> pts = new List<IDataSourceValue>();
                    // The buffered pass takes every visible point but the last item; the
                    // non-buffered pass takes the preceding point and the last one, so the fill
                    // joins the two passes.
                    if (p.IsBuffered)
                    {
                        foreach (IDataSourceValue currentpoint in data.GetPointsBetween(p.PlotRange, RangeType.Intersection))
                        {
                            if (currentpoint != lastpt)
                            {
                                pts.Add(currentpoint);
                            }
                        }
                    }
                    else
                    {
                        lastpoint = data.GetPreceedingItem(lastpt.Time);
                        if (lastpoint != null)
                        {
                            pts.Add(lastpoint);
                            pts.Add(lastpt);
                        }
                    }


                    var plotstate = p.Graphics.Save();
                    try
                    {
                        List<Point> pts1 = new List<Point>();
                        List<Point> pts2 = new List<Point>();

                        foreach (var currentpoint in pts)
                        {
                            var currentvalue1 = (double?)bandfield1.GetFieldValue(currentpoint);
                            var currentvalue2 = (double?)bandfield2.GetFieldValue(currentpoint);
                            // Only points where both bands have a value are kept, so pts1 and pts2
                            // always have the same length, which DrawRibbonSegment relies on.
                            if (currentvalue1.HasValue && currentvalue2.HasValue)
                            {
                                int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0);
                                int volposcurrent1 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue1.Value), 0);
                                int volposcurrent2 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue2.Value), 0);

                                pts1.Add(new Point(xposcurrent, volposcurrent1));
                                pts2.Add(new Point(xposcurrent, volposcurrent2));
                            }
                        }

                        DrawRibbonSegment(p.Graphics, pts1, pts2, color1.Value, color2.Value, (int)fopacity.Value);
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StudyBase.DrawBandPlot(), Render error. {0}", e);
                    }
                    finally
                    {
                        p.Graphics.Restore(plotstate);
                    }
                    // Both outlines are forced to solid through a fixed Value in place of a script
                    // reference.
                    DrawLinePlot(p, linecolor1, lineweightref, new Value(LineStyle.Solid), data, bandfield1, 0);
                    DrawLinePlot(p, linecolor2, lineweightref, new Value(LineStyle.Solid), data, bandfield2, 0);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Painting error. {0}", e.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Fills between two point lists of equal length, switching color where the lines cross. It
        /// walks the segments in order. When a segment pair intersects within the x span of the
        /// first list's segment, it closes a polygon from the previous crossing, forward along pts1
        /// to the crossing and back along pts2. The tail after the last crossing is filled the same
        /// way. Fewer than two points fill nothing.
        /// </summary>
        void DrawRibbonSegment(Graphics g, List<Point> pts1, List<Point> pts2, Color color1, Color color2, int fillalpha)
        {
            if (pts1.Count < 2)
                return;
            using (var disposable = new DisposableCollection())
            {
                Brush brush1 = new SolidBrush(Color.FromArgb(fillalpha, color1));
                disposable.Add(brush1);
                Brush brush2 = new SolidBrush(Color.FromArgb(fillalpha, color2));
                disposable.Add(brush2);

                Pen p1 = new Pen(color1);
                disposable.Add(p1);
                Pen p2 = new Pen(color2);
                disposable.Add(p2);
                int startindex1 = 0;

                // The first polygon starts from pts2's first point, because there is no earlier
                // crossing yet.
                Point previntersection = pts2[0];
                for (int i = 1; i < pts1.Count; ++i)
                {
                    var i1 = Geometry.LineIntersect(pts1[i - 1], pts1[i], pts2[i - 1], pts2[i]);
                    // Point.Empty stands for no intersection, and a crossing outside the segment's
                    // x span is ignored.
                    if (i1 != Point.Empty && i1.X >= pts1[i - 1].X && i1.X <= pts1[i].X)
                    {
                        // The color is chosen at the polygon's first index: when pts1 is at or
                        // below pts2 on screen (larger or equal Y), brush2 is used, otherwise
                        // brush1.
                        bool isPrimary = pts1[startindex1].Y >= pts2[startindex1].Y;
                        var path = new GraphicsPath(FillMode.Winding);
                        path.AddLine(previntersection, pts1[startindex1]);
                        for (int j = startindex1 + 1; j < i; ++j)
                        {
                            path.AddLine(pts1[j - 1], pts1[j]);
                        }
                        path.AddLine(pts1[i - 1], i1);
                        path.AddLine(i1, pts2[i - 1]);
                        for (int j = i - 1; j > startindex1; --j)
                        {
                            path.AddLine(pts2[j], pts2[j - 1]);
                        }
                        path.CloseFigure();
                        g.FillPath(isPrimary ? brush2 : brush1, path);
                        // The next polygon begins at this crossing and at point i.
                        startindex1 = i;
                        previntersection = i1;
                    }
                }

                // Closes the last stretch, from the final crossing, or from the start, to the end
                // of both lists.
                if (startindex1 != pts1.Count)
                {
                    var ei = pts1.Count;
                    bool isPrimary = pts1[startindex1].Y >= pts2[startindex1].Y;
                    var path = new GraphicsPath(FillMode.Winding);
                    path.AddLine(previntersection, pts1[startindex1]);
                    for (int j = startindex1 + 1; j < ei; ++j)
                    {
                        path.AddLine(pts1[j - 1], pts1[j]);
                    }
                    path.AddLine(pts1[ei - 1], pts2[ei - 1]);
                    for (int j = ei - 1; j > startindex1; --j)
                    {
                        path.AddLine(pts2[j], pts2[j - 1]);
                    }
                    path.CloseFigure();
                    g.FillPath(isPrimary ? brush2 : brush1, path);
                }
            }
        }

        /// <summary>
        /// Fills between an upper and a lower band and then draws the centre dotted and both bands
        /// solid, all shifted by offset whole intervals. Opacity follows the same rule as the
        /// ribbon, clamped and multiplied by 2.5, but with 20 as the alpha when none is given.
        /// Points are gathered only when a fill color is set.
        /// </summary>
        protected void DrawBandPlot2(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ColorValueRef fillcolorref, NumValueRef fillopacity, IDataSource data, DataField centerfield, DataField upperbandfield, DataField lowerbandfield, int offset)
        {
            if (data == null || data.Count < 2)
                return;

            var state = p.Graphics.Save();
            try
            {
                using (var disposables = new DisposableCollection())
                {
                    int plotoffset = (int)Math.Round(offset * p.TimeScale.IntervalSize, 0);
                    TimeRange plotrange = p.PlotRange;
                    if (offset != 0)
                    {
                        plotrange = plotrange.Expanded(p.TimeScale.GetPlotTimeRange(offset));
                    }

                    IDataSourceValue lastpoint = null;
                    IDataSourceValue lastpt = data.GetLastItem();
                    Color? fillcolor = fillcolorref.GetColorValue(0);
                    double? fopacity = fillopacity.GetNumValue(0);
                    if (!fopacity.HasValue)
                        fopacity = 20;
                    else
                        fopacity = 2.5 * Math.Min(100, Math.Max(0, fopacity.Value));
                    List<IDataSourceValue> pts = new List<IDataSourceValue>();
                    if (fillcolor.HasValue)
                    {
                        if (p.IsBuffered)
                        {
                            foreach (IDataSourceValue currentpoint in data.GetPointsBetween(p.PlotRange, RangeType.Intersection))
                            {
                                if (currentpoint != lastpt)
                                {
                                    pts.Add(currentpoint);
                                }
                            }
                        }
                        else
                        {
                            lastpoint = data.GetPreceedingItem(lastpt.Time);
                            if (lastpoint != null)
                            {
                                pts.Add(lastpoint);
                                lastpoint = null;
                                pts.Add(lastpt);

                                // When the intervals differ and the chart runs past the last
                                // point, a point is added at the chart's last bar time, built from
                                // the last point with index int.MaxValue, so the fill reaches the
                                // chart edge.
                                if (!BarInterval.Equals(p.ChartInterval) && p.LastBarTime > lastpt.Time)
                                {
                                    //enloarge last cus point to chart edge
                                    var cusvalue = lastpt as CUSScript.CUSValue;
                                    pts.Add(new CUSScript.CUSValue(p.LastBarTime, int.MaxValue, cusvalue));
                                }
                            }
                        }
                    }


                    var plotstate = p.Graphics.Save();
                    try
                    {
                        // Convert.ToInt32 rounds the scaled opacity to a whole alpha, e.g. 2.5 ×
                        // 33 = 82.5 becomes 82.
                        Brush brush = new SolidBrush(Color.FromArgb(Convert.ToInt32(fopacity.Value), fillcolor.Value));
                        disposables.Add(brush);
                        var path = new GraphicsPath(FillMode.Winding);
                        List<Point> pts1 = new List<Point>();
                        List<Point> pts2 = new List<Point>();

                        foreach (var currentpoint in pts)
                        {
                            var currentvalue1 = (double?)upperbandfield.GetFieldValue(currentpoint);
                            var currentvalue2 = (double?)lowerbandfield.GetFieldValue(currentpoint);
                            if (currentvalue1.HasValue && currentvalue2.HasValue)
                            {
                                int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0) + plotoffset;
                                int volposcurrent1 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue1.Value), 0);
                                int volposcurrent2 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue2.Value), 0);

                                pts1.Add(new Point(xposcurrent, volposcurrent1));
                                pts2.Add(new Point(xposcurrent, volposcurrent2));
                            }
                        }
                        // The outline runs forward along the upper band, drops to the lower band
                        // at the end and runs back along the lower band, closing the area between
                        // them; it needs at least two points.
                        if (pts1.Count > 1)
                        {
                            for (int i = 1; i < pts1.Count; ++i)
                            {
                                path.AddLine(pts1[i - 1], pts1[i]);
                            }
                            path.AddLine(pts1[pts1.Count - 1], pts2[pts2.Count - 1]);
                            for (int i = pts2.Count - 2; i >= 0; --i)
                            {
                                path.AddLine(pts2[i + 1], pts2[i]);
                            }
                            p.Graphics.FillPath(brush, path);
                        }
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StudyBase.DrawBandPlot(), Render error. {0}", e);
                    }
                    finally
                    {
                        p.Graphics.Restore(plotstate);
                    }

                    // The lines are drawn after the fill so they lie over it, and each carries the
                    // same offset.
                    DrawLinePlot(p, linecolorref, lineweightref, new Value(LineStyle.Dot), data, centerfield, offset);
                    DrawLinePlot(p, linecolorref, lineweightref, new Value(LineStyle.Solid), data, upperbandfield, offset);
                    DrawLinePlot(p, linecolorref, lineweightref, new Value(LineStyle.Solid), data, lowerbandfield, offset);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Painting error. {0}", e.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Fills a ribbon between an upper and a lower band through HRibbon, which splits it into
        /// polygons flagged as alternate or not. Missing line and fill colors fall back to blue and
        /// red. Opacity is clamped and multiplied by 2.5, with 20 when none is given. Only fills
        /// are drawn here, no outlines.
        /// </summary>
        protected void DrawRibbonPlot(PaintArgs p, NumValueRef lineweightref, ColorValueRef linecolorref, ColorValueRef altinecolorref, ColorValueRef fillcolorref, ColorValueRef altfillcolorref, NumValueRef fillopacity, IDataSource data, DataField upperbandfield, DataField lowerbandfield, int offset)
        {
            if (data == null || data.Count < 2)
                return;

            var state = p.Graphics.Save();
            try
            {
                using (var disposables = new DisposableCollection())
                {
                    // get plotting offset
                    int plotoffset = (int)Math.Round(offset * p.TimeScale.IntervalSize, 0);

                    // plot range is the curent time range on plot
                    TimeRange plotrange = p.PlotRange;

                    // get last point time, if available and use it to expand plotrange 
                    var lastpt = data.GetLastItem();
                    if (lastpt != null)
                    {
                        // The range is widened to the last point's time so that point is always
                        // read, even when it lies past the visible range.
                        plotrange = plotrange.Expanded(lastpt.Time);
                    }

                    // adjust based on offset
                    if (offset != 0)
                    {
                        plotrange = plotrange.Expanded(p.TimeScale.GetPlotTimeRange(offset));
                    }

                    // set colors
                    var color1 = linecolorref.GetColorValue(0);
                    var color2 = altinecolorref.GetColorValue(0);
                    var fillcolor1 = fillcolorref.GetColorValue(0);
                    var fillcolor2 = altfillcolorref.GetColorValue(0);

                    // get opacity, 0 to 100
                    var fopacity = fillopacity.GetNumValue(0);
                    if (!fopacity.HasValue)
                        fopacity = 20;
                    else
                        fopacity = 2.5 * Math.Min(100, Math.Max(0, fopacity.Value));

                    // create pens for primary & alt outline
                    Pen linepen = new Pen(color1 ?? Color.Blue);
                    disposables.Add(linepen);
                    Pen altlinepen = new Pen(color2 ?? Color.Red);
                    disposables.Add(altlinepen);

                    // create brushes for primary & alt fills
                    Brush brush = new SolidBrush(Color.FromArgb(Convert.ToInt32(fopacity.Value), fillcolor1 ?? Color.Blue));
                    disposables.Add(brush);
                    Brush altbrush = new SolidBrush(Color.FromArgb(Convert.ToInt32(fopacity.Value), fillcolor2 ?? Color.Red));
                    disposables.Add(altbrush);

                    List<Point> pts1 = new List<Point>();
                    List<Point> pts2 = new List<Point>();

                    // Each band collects its own points, so a point missing in one band does not
                    // drop the point from the other.
                    foreach (IDataSourceValue currentpoint in data.GetPointsBetween(plotrange, RangeType.Intersection))
                    {
                        var currentvalue1 = (double?)upperbandfield.GetFieldValue(currentpoint);
                        var currentvalue2 = (double?)lowerbandfield.GetFieldValue(currentpoint);
                        int xposcurrent = (int)Math.Round(p.TimeScale.GetTimePosition(currentpoint.Time), 0) + plotoffset;

                        if (currentvalue1.HasValue)
                        {
                            // Rounding away from zero keeps halves from being rounded to the even
                            // neighbour, so a .5 position always moves the same way.
                            int volposcurrent1 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue1.Value), 0, MidpointRounding.AwayFromZero);
                            pts1.Add(new Point(xposcurrent, volposcurrent1));
                        }
                        if (currentvalue2.HasValue)
                        {
                            int volposcurrent2 = (int)Math.Round(p.ValueScale.ValuePosition(currentvalue2.Value), 0, MidpointRounding.AwayFromZero);
                            pts2.Add(new Point(xposcurrent, volposcurrent2));
                        }
                    }

                    var ribbon = new HRibbon(pts1.ToArray(), pts2.ToArray());
                    var polygons = ribbon.Polygons;
                    int rangestart = 0;
                    int rangeend = polygons.Count - 1;
                    // The buffered pass fills every polygon except the last; the non-buffered pass
                    // fills only the last two. With 5 polygons: buffered 0 to 3, non-buffered 3 to
                    // 4. With none, both ranges are empty.
                    if (p.IsBuffered)
                    {
                        rangeend--;
                    }
                    else
                    {
                        rangestart = Math.Max(0, rangeend - 1);
                    }

                    // loop through poloygons and fill
                    for (int index = rangestart; index <= rangeend; ++index)
                    {

                        // get polygon
                        HPolygon poly = polygons[index];

                        // create graphics path
                        if (Rectangle.Round(p.PlotRect).IntersectsWith(poly.Bounds))
                        {
                            GraphicsPath path = new GraphicsPath();
                            // Each path is added to the collection and released when the using
                            // block ends.
                            disposables.Add(path);
                            path.FillMode = FillMode.Winding;
                            path.AddPolygon(poly.GetPolygonPoints());

                            // fill
                            p.Graphics.FillPath(poly.IsAlt ? brush : altbrush, path);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StudyBase.DrawRibbonPlot(), Render error: {0}", e);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Same guard as DrawBandPlot2, then passes every argument on unchanged.
        /// </summary>
        protected void DrawBandPlot(PaintArgs p, ColorValueRef linecolorref, NumValueRef lineweightref, ColorValueRef fillcolorref, NumValueRef fillopacity, IDataSource data, DataField centerfield, DataField upperbandfield, DataField lowerbandfield, int offset)
        {
            if (data == null || data.Count < 2)
                return;
            DrawBandPlot2(p, linecolorref, lineweightref, fillcolorref, fillopacity, data, centerfield, upperbandfield, lowerbandfield, offset);
        }
    }
}
