/*
 * Wraps a plug-in overlay so that it draws over another study's panel and value scale. It refuses
 * to create a value scale of its own and fits the shared scale only to fields marked as tick
 * prices. Each study gets its own configuration category, keyed by its unique ID and name.
 * Everything else comes from PluginStudy.
 */
using DALLEDEX.Plugin.Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DataPoint = DALLEDEX.Plugin.Chart.DataPoint;
using System;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
	[Study("PLG_OVR", "Plugin Overlay", StudyType.Overlay, StudyCategory.None, Enabled = true, Description = "A plug-in overlay study.")]
    [ConfigurableAttribute("Plugin Study", "Wraps an overlay study plug-in.", UserDefaults = false)]
    internal class PluginOverlayStudy<T> : PluginStudy<T> where T : DataPoint
    {
        public PluginOverlayStudy(ChartPanel chart
                                    , BarInterval interval
                                    , MarketData.IMarket market
                                    , string restoreID
                                    , string label
                                    , Lazy<IChartStudy, IChartStudyMetadata> export)
            : base(chart, interval, market, restoreID, label, export)
        {
        }

        public PluginOverlayStudy(BarDataSeries series, string id, Lazy<IChartStudy, IChartStudyMetadata> export) 
            : base(series, id, export) { }

        /// <summary>
        /// Always throws NotSupportedException; an overlay has to sit as a secondary study on a
        /// panel that already has a scale.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        /// <summary>
        /// Only fields with IsTickPrice contribute, so non-price outputs do not stretch the price
        /// scale the overlay shares. Points within the range, end included, are scanned and nulls
        /// are skipped; with nothing found the default Range is returned.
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
        /// A new SimpleConfigCategory is built on every read, keyed by UniqueId and the current
        /// StudyName, so a changed label shows in the next one.
        /// </summary>
        public override IConfigCategory ConfigCategory
        {
            get { return new SimpleConfigCategory(this.UniqueId, this.StudyName); }
        }
    }
}
