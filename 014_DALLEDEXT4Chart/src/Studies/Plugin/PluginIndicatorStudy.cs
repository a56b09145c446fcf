/*
 * Wraps a plug-in indicator so that it draws in its own chart panel with its own value scale. The
 * scale is built from the plug-in's scale configuration and fitted to every exported field of the
 * computed points in view. Settings go under the panel's configuration category. Construction,
 * painting and computation come from PluginStudy.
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
    /// <summary>
    /// Registers the class under the study ID PLG_IND as an indicator-type study, and sets
    /// UserDefaults to false on its configurable attribute.
    /// </summary>
    [Study("PLG_IND", "Plugin Indicator", StudyType.Indicator, StudyCategory.None, Enabled = true, Description = "A plug-in indicator study.")]
    [ConfigurableAttribute("Plugin Study", "Wraps an indiciator study plug-in.", UserDefaults = false)]
    internal class PluginIndicatorStudy<T> : PluginStudy<T> where T : DataPoint
    {
        public PluginIndicatorStudy(ChartPanel chart
                                    , BarInterval interval
                                    , MarketData.IMarket market
                                    , string restoreID
                                    , string id
                                    , Lazy<IChartStudy, IChartStudyMetadata> export)
            : base(chart, interval, market, restoreID, id, export)
        {
        }

        public PluginIndicatorStudy(BarDataSeries series, string id, Lazy<IChartStudy, IChartStudyMetadata> export) 
            : base(series, id, export) { }

        public override IValueScale CreateValueScale()
        {
            // A plug-in that supplies no scale configuration gets ValueScaleConfig.Default.
            var config = Plugin.ValueScaleConfig ?? ValueScaleConfig.Default;
            var scale_options = new ValueScaleOptions()
            {
                BehaviorOptions = (ScaleBehavior)(int)config.BehaviorFlags
            };
            // The fixed minimum and maximum are set only when the configured range is non-empty
            // and IsNormal holds; otherwise they are left unset.
            if (!config.FixedValueRange.IsEmpty && config.FixedValueRange.IsNormal)
            {
                scale_options.FixedMinimum = (double)config.FixedValueRange.Start;
                scale_options.FixedMaximum = (double)config.FixedValueRange.End;
            }

            var scale = new ValueScale(Panel, scale_options);
            scale.Decimals = config.DefaultScaleDecimals;
            return scale;
        }

        /// <summary>
        /// Unlike the base version, which keeps only tick-price fields, every field of the data
        /// definition counts here. Points in the time range, end included, widen the range one
        /// non-null value at a time. With no points, or only nulls, the default Range is returned.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            var val_range = new Range<double>();
            foreach (var dp in PluginData.GetPointsBetween(range, RangeType.IncludeEnd))
            {
                for (int i = 0; i < DataDef.FieldCount; i++)
                {
                    var val = DataDef[i].GetFieldValue(dp);
                    if (val != null)
                        val_range = val_range.Expanded(Convert.ToDouble(val));
                }
            }
            return val_range;
        }

        /// <summary>
        /// Returns the owning panel's category instead of a study-specific one.
        /// </summary>
        public override IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }
    }
}
