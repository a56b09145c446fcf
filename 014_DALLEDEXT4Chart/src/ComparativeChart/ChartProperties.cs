/*
 * Holds chart-wide settings exposed through the configuration framework: theme, colors,
 * value-scale side, comparison type, bar interval, history depth and a market limit. Attributes
 * give each property its label, user level, default and per-theme defaults. The ComparisonType,
 * HistoryDepth and MaxMarkets setters call the owning chart's OnComparisonTypeChanged only when
 * the value actually changes. BarInterval has no field of its own and reads and writes straight
 * through to the chart.
 */
using System;
using System.ComponentModel;
using System.Drawing;

using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ComparativeChart.Studies;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.ComparativeChart
{
    /// <summary>
    /// One instance belongs to a chart; ChartPanel reads its ClassicTheme and HistoryDepth, and
    /// writes ComparisonType from its header buttons.
    /// </summary>
    [Configurable("General", "General properties that apply to chart as a whole.")]
    public class ChartProperties : IConfigurable
    {
        /// <summary>
        /// Set once by the constructor; the setters below depend on it being non-null to send
        /// change notifications.
        /// </summary>
        private ComparativeChart mChart = null;

        /// <summary>
        /// A GUID per instance; ObjectId returns its string form.
        /// </summary>
        private Guid mId = Guid.NewGuid();

        /// <summary>
        /// ClassicTheme reads true while this is null or empty.
        /// </summary>
        private string mDisplayTheme = string.Empty;

        private bool mIncrmentalHistoryPeriods = true;

        private Color mControlBackgroundColor = SystemColors.Control;

        private Color mControlForegroundColor = Color.Black;

        private Color mPlotBackgroundColor = Color.White;

        private Color mPlotBackgroundColor3D = Color.DarkGray;

        private Color mGridlineColor = Color.WhiteSmoke;

        private ValueScalePosition mValueScalePosition = ValueScalePosition.Right;

        private ComparisonType mComparisonType = ComparisonType.Current;

        /// <summary>
        /// ChartPanel divides by this to shade historical bars. The 1 to 15 range comes only from
        /// the attribute; the setter does not enforce it.
        /// </summary>
        private int mHistoryDepth = 5;

        /// <summary>
        /// The -1 to 15 range is declared on the attribute and is not checked by the setter.
        /// </summary>
        private int mMaxMarkets = -1;

        public ChartProperties(ComparativeChart chart)
        {
            mChart = chart;
        }

        [PropertyConfig("Display Theme", "The display theme last set.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        public string DisplayTheme
        {
            get { return mDisplayTheme; }
            set { mDisplayTheme = value; }
        }

        /// <summary>
        /// Derived from DisplayTheme on each read; it is never stored.
        /// </summary>
        public bool ClassicTheme
        {
            get { return string.IsNullOrEmpty(DisplayTheme); }
        }

        [PropertyConfig("Incr Hist Periods", "Whether historical periods should be incremental or data drvien.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        public bool IncrementalHistoryPeriods
        {
            get { return mIncrmentalHistoryPeriods; }
            set 
            {
                // Eliminated this property because too late to redesign comparisons to support
                // incremental history.
            }
        }

        /// <summary>
        /// The plain DefaultValue (Control) differs from both theme defaults, White and Black, so
        /// which one applies depends on how defaults are chosen.
        /// </summary>
        [PropertyConfig("Control Background Color", "Sets the control background color.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(typeof(Color), "Control")]
        [ThemeDefaultValue("", typeof(Color), "White")]
        [ThemeDefaultValue("Dark",typeof(Color),"Black")]
        public Color ControlBackgroundColor
        {
            get { return mControlBackgroundColor; }
            set { mControlBackgroundColor = value; }
        }

        [PropertyConfig("Control Foreground Color", "Sets the control foreground color.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(typeof(Color), "Black")]
        [ThemeDefaultValue("", typeof(Color), "Black")]
        [ThemeDefaultValue("Dark", typeof(Color), "#808080")]
        public Color ControlForegroundColor
        {
            get { return mControlForegroundColor; }
            set { mControlForegroundColor = value; }
        }

        [PropertyConfig("Background Color", "Sets the chart background color.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(typeof(Color), "White")]
        [ThemeDefaultValue("", typeof(Color), "White")]
        [ThemeDefaultValue("Dark", typeof(Color), "Black")]
        public Color PlotBackgroundColor
        {
            get { return mPlotBackgroundColor; }
            set { mPlotBackgroundColor = value; }
        }

        [PropertyConfig("3D Axis Background Color", "Sets the chart 3d axis  background color.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(typeof(Color), "DarkGray")]
        [ThemeDefaultValue("", typeof(Color), "DarkGray")]
        [ThemeDefaultValue("Dark", typeof(Color), "#333333")]
        public Color PlotBackgroundColor3D
        {
            get { return mPlotBackgroundColor3D; }
            set { mPlotBackgroundColor3D = value; }
        }

        [PropertyConfig("Gridline Color", "Sets the color for the gridlines.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(typeof(Color), "WhiteSmoke")]
        [ThemeDefaultValue("", typeof(Color), "WhiteSmoke")]
        [ThemeDefaultValue("Dark", typeof(Color), "#202020")]
        public Color GridlineColor
        {
            get { return mGridlineColor; }
            set { mGridlineColor = value; }
        }

        [PropertyConfig("Value Scale Position", "Whether to display the value scales on the left or right or the charts.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(ValueScalePosition.Right)]
        public ValueScalePosition ValueScalePosition
        {
            get { return mValueScalePosition; }
            set { mValueScalePosition = value; }
        }

        [PropertyConfig("Display Type", "The type of comparison to display.")]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(ComparisonType.Current)]
        public ComparisonType ComparisonType
        {
            get { return mComparisonType; }
            // Notifies only on a real change, so reassigning the current type does not rebuild the
            // chart.
            set
            {
                if (mComparisonType != value)
                {
                    mComparisonType = value;
                    mChart.OnComparisonTypeChanged();
                }
            }
        }

        /// <summary>
        /// Reads and writes the chart's HistoricBarInterval directly; no change notification is
        /// raised from here.
        /// </summary>
        [PropertyConfig("Bar Interval", "Bar size for the historical charts.")]
        public DALLEDEX.T4Chart.BarInterval BarInterval
        {
            get { return mChart.HistoricBarInterval; }
            set { mChart.HistoricBarInterval = value; }
        }

        [PropertyConfig("History Depth", "How many bars of history to display on the history bar chart.", MinValue = 1, MaxValue = 15)]
        [DefaultValue(5)]
        public int HistoryDepth
        {
            get { return mHistoryDepth; }
            // As with ComparisonType, a changed depth triggers the same chart notification, so
            // historical charts are rebuilt with the new bar count.
            set
            {
                if (mHistoryDepth != value)
                {
                    mHistoryDepth = value;
                    mChart.OnComparisonTypeChanged();
                }
            }
        }

        [PropertyConfig("Max Markets", "The maximum number of markets to display on the chart.", MinValue = -1, MaxValue = 15)]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(-1)]
        public int MaxMarkets
        {
            get { return mMaxMarkets; }
            // A changed limit also goes through OnComparisonTypeChanged.
            set
            {
                if (mMaxMarkets != value)
                {
                    mMaxMarkets = value;
                    mChart.OnComparisonTypeChanged();
                }
            }
        }

        #region IConfigurable Implementation

        /// <summary>
        /// ObjectName, ObjectId and Category identify these settings to the configuration
        /// framework.
        /// </summary>
        public string ObjectName
        {
            get { return "General Chart"; }
        }

        public string ObjectId
        {
            get { return mId.ToString(); }
        }

        public string Category
        {
            get { return "Chart"; }
        }

        /// <summary>
        /// No property is filtered, and IsEnabled reports every property as enabled.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            bool ret = false;
            return ret;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        #endregion
    }

}
