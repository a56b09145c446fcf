/*
 * Holds the chart-wide display settings that the property explorer edits. Attributes supply each
 * setting's label, help text, group, defaults, theme defaults and user level. Most setters only
 * store the value. A few push the change to the owning TradeChart: WindowName and DrawCrosshairs
 * call OnChartConfigChanged, GlobalCrosshairs calls OnGlobalSettingsChanged, and the auto-scale
 * setters may reset the value scales and then refresh. GlobalCrosshairs is backed by a static
 * field, so every instance in the process shares it. A chart must be passed in, because the two
 * button values bind to its handlers and several setters call into it.
 */
using System;
using System.Drawing;

using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Configuration;
using Newtonsoft.Json;

namespace DALLEDEX.T4Chart
{
    /// <summary>
	/// ChartProperties
	/// 
    /// These are chart level properties  that are exposed to the property explorer interface.  These are chart level settings only.
    /// They apply to the chart as a whole.  If chart level properties need to interact with study level settings, apply them by overriding
    /// methods in the study class.
    /// </summary>
	[ConfigurableAttribute("General", "General properties that apply to chart as a whole.", UserDefaults = false)]
    internal class ChartProperties : IConfigurable
    {
        /// <summary>
        /// Built once in the constructor; the DefaultWindow and SaveCopy getters return these same
        /// instances every time.
        /// </summary>
        private readonly ButtonValue mDefaultWindowValue;
        private readonly ButtonValue mSaveCopyValue;

        /// <summary>
        /// Static, so a change made through one chart's properties is what every ChartProperties
        /// instance reports.
        /// </summary>
        private static bool mGlobalCrosshairs = false;

        /// <summary>
        /// Chooses when summaries appear. Always is 0, so it is also the value of an unset field of
        /// this type.
        /// </summary>
        public enum SummaryDisplayOption
        {
            [Description("Always")]
            Always = 0,
            [Description("On Hover")]
            OnHover,
            [Description("Never")]
            Never,
        }


        /// <summary>
        /// Chooses how trade days are marked when HighlightTradeDays is on; this class only stores
        /// the choice.
        /// </summary>
        public enum TradeDayHighlightMethod
        {
            Background = 0,
            Box
        };

        #region Private Members

        /// <summary>
        /// The owning chart. It is set in the constructor and used by the button handlers and by
        /// the setters that notify or refresh. It must not be null, since the constructor binds to
        /// its handlers straight away.
        /// </summary>
        private TradeChart mChart = null;

        /// <summary>
        /// Created fresh for each instance, so ObjectId differs for every ChartProperties built,
        /// even for the same chart settings.
        /// </summary>
        private Guid mId = Guid.NewGuid();

        /// <summary>
        /// Starts as an EmptyThemeStyles. FilterProperty reads its ShowCustomTitlebar, but only
        /// when asked about TitlebarStyle, so a null theme fails only on that query.
        /// </summary>
        public IThemeStyles Theme { get; set; } = new EmptyThemeStyles();

        private string mWindowName = "";
        private string mDisplayTheme = string.Empty;

        private Color mPlotBackgroundColor = Color.White;
        private Color mPlotForegroundColor = Color.Black;
        private Color mGridlineColor = Color.WhiteSmoke;

        private ValueScalePosition mValueScalePosition = ValueScalePosition.Right;

        private bool mAutoScalePrices = true;
        private int mAutoScaleMargin = 10;

        private bool mUseAntiAliasing = true;

        private bool mDisplayNetChange = true;
        private bool mDisplayNetChangePercent = true;

        private bool mDisplaySettlementPrices = false;
        /// <summary>
        /// Alpha 155 of 255 makes the settlement color partly transparent over the plot.
        /// </summary>
        private Color mSettlementPriceColor = Color.FromArgb(155, 255, 239, 17);
        private bool mHighlightLastTrade = true;

        private bool mHighlightTradeDays = true;
        private TradeDayHighlightMethod mTradeDayHighlight = TradeDayHighlightMethod.Background;

        private bool mDrawCrosshairs = true;
        private Color mCrosshairColor = Color.Red;
        private int mCrosshairThickness = 1;
        private bool mDrawCrosshairLabels = true;

        private bool mUseBufferedGraphics = false;


        #endregion

        #region Constructor and Destructors

        public ChartProperties(TradeChart chart)
        {
            mChart = chart;

            // Labels are looked up through the resource manager, keyed by this type. Each button
            // calls the chart's handler, so mChart has to be assigned before these two lines.
            mDefaultWindowValue = new ButtonValue(ResourceManager.GetResourceString(GetType(), "Save as Default"), mChart.OnSetDefaultWindow);
            mSaveCopyValue = new ButtonValue(ResourceManager.GetResourceString(GetType(), "Save Copy"), mChart.OnSaveCopy);
        }

        #endregion

        /// <summary>
        /// Hidden from the explorer by FilterProperty whenever the current theme does not show a
        /// custom titlebar.
        /// </summary>
        [PropertyConfigAttribute("Titlebar Style",
            "<h4>TITLEBAR STYLE</h4><hr><p>A style to be applied to the titlebar of windows representing a specific contract.</p>")]
        public ITitlebarStyle TitlebarStyle { get; set; } = new EmptyTitlebarStyle();

        /// <summary>
        /// Display Summaires parameter specific to Chart Summaries
        /// </summary>
        [PropertyConfig("Display Summaries", "When to display chart summary values.", CustomGroup = "Chart Summaries")]
        [DefaultValue(SummaryDisplayOption.Always)]
        public SummaryDisplayOption SummaryDisplay { get; set; } = SummaryDisplayOption.Always;

        /// <summary>
        /// Edited through the SummaryArrangementSelector editor. Chart summaries start at
        /// VertTopLeft, while market summaries start at VertTopRight, so by default the two groups
        /// sit in opposite corners.
        /// </summary>
        [PropertyConfig("Position", "Where to display chart summaries.", CustomGroup = "Chart Summaries", CustomEditor = "SummaryArrangementSelector")]
        [DefaultValue(SummaryArrangement.VertTopLeft)]
        public SummaryArrangement ChartSummaryArrangement { get; set; } = SummaryArrangement.VertTopLeft;

        /// <summary>
        /// Display Summaires parameter specific to Market Summaries
        /// </summary>
        [PropertyConfig("Display Summaries", "When to display market summary values.", CustomGroup = "Market Summaries")]
        [DefaultValue(SummaryDisplayOption.Always)]
        public SummaryDisplayOption MarketSummaryDisplay { get; set; } = SummaryDisplayOption.Always;

        /// <summary>
        /// Same editor as the chart summary position, but a separate value under the Market
        /// Summaries group.
        /// </summary>
        [PropertyConfig("Position", "Where to display market summaries.", CustomGroup = "Market Summaries", CustomEditor = "SummaryArrangementSelector")]
        [DefaultValue(SummaryArrangement.VertTopRight)]
        public SummaryArrangement MarketrtSummaryArrangement { get; set; } = SummaryArrangement.VertTopRight;

        /// <summary>
        /// The three market display toggles below all start off and are only stored here.
        /// </summary>
        [PropertyConfig("Display Market TTV", "Whether to display total traded volume of the market or not.", CustomGroup = "Market Summaries")]
        [DefaultValue(false)]
        public bool DisplayMarketTTV { get; set; } = false;

        [PropertyConfig("Display Market High", "Whether to display market high price or not.", CustomGroup = "Market Summaries")]
        [DefaultValue(false)]
        public bool DisplayMarketHigh { get; set; } = false;

        [PropertyConfig("Display Market Low", "Whether to display the market low price or not.", CustomGroup = "Market Summaries")]
        [DefaultValue(false)]
        public bool DisplayMarketLow { get; set; } = false;

        /// <summary>
        /// Marked Advanced. The value is only stored; this class does not switch rendering paths
        /// itself.
        /// </summary>
        [PropertyConfig("Use Buffered Graphics", "Uses specialized BufferGraphics classes for rendering.", Restorable = false)]
        [UserLevel(ConfigUserLevel.Advanced)]
        public bool UseBufferedGraphics
        {
            get { return mUseBufferedGraphics; }
            set { mUseBufferedGraphics = value; }
        }

        /// <summary>
        /// Marked NonUser. It records the last theme name as a plain string with no check against
        /// known themes.
        /// </summary>
        [PropertyConfig("Display Theme", "The display theme last set.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        public string DisplayTheme
        {
            get { return mDisplayTheme; }
            set { mDisplayTheme = value; }
        }

        /// <summary>
        /// Every set notifies the chart through OnChartConfigChanged, even when the new name equals
        /// the old one.
        /// </summary>
        [PropertyConfig("Name", "Custom name for this window.")]
        [DefaultValue("")]
        public string WindowName
        {
            get { return mWindowName; }
            set
            {
                mWindowName = value;
                mChart.OnChartConfigChanged();
            }
        }

        /// <summary>
        /// Read-only. It exposes the constructor's button, which calls the chart's
        /// OnSetDefaultWindow.
        /// </summary>
        [PropertyConfig("Layout", "Sets the default window.", Restorable = false)]
        public ButtonValue DefaultWindow
        {
            get { return mDefaultWindowValue; }
        }

        /// <summary>
        /// Read-only. It exposes the constructor's button, which calls the chart's OnSaveCopy.
        /// </summary>
        [PropertyConfig("Save", "Saves a copy of the window settings.", Restorable = false)]
        public ButtonValue SaveCopy
        {
            get { return mSaveCopyValue; }
        }

        // Chart Display
        [PropertyConfig("Background Color", "Sets the chart background color.")]
        [DefaultValue(typeof(Color), "White")]
        [ThemeDefaultValue("", typeof(Color), "White")]
        [ThemeDefaultValue("Dark", typeof(Color), "Black")]
        public Color PlotBackgroundColor
        {
            // The theme defaults give White for the default theme and Black for Dark. The setter
            // neither notifies nor refreshes the chart.
            get { return mPlotBackgroundColor; }
            set { mPlotBackgroundColor = value; }
        }

        [PropertyConfig("Foreground Color", "Sets the chart foreground color.")]
        [DefaultValue(typeof(Color), "Black")]
        [ThemeDefaultValue("", typeof(Color), "Black")]
        [ThemeDefaultValue("Dark", typeof(Color), "#808080")]
        public Color PlotForegroundColor
        {
            // The Dark theme default is a mid gray (#808080) instead of Black. The value is only
            // stored.
            get { return mPlotForegroundColor; }
            set { mPlotForegroundColor = value; }
        }

        [PropertyConfig("Gridline Color", "Sets the color for the gridlines.")]
        [DefaultValue(typeof(Color), "WhiteSmoke")]
        [ThemeDefaultValue("", typeof(Color), "WhiteSmoke")]
        [ThemeDefaultValue("Dark", typeof(Color), "#333333")]
        public Color GridlineColor
        {
            // The Dark theme default is #333333, against WhiteSmoke otherwise. The value is only
            // stored.
            get { return mGridlineColor; }
            set { mGridlineColor = value; }
        }

        [PropertyConfig("Value Scale Position", "Whether to display the value scales on the left or right or the charts.")]
        [DefaultValue(ValueScalePosition.Right)]
        public ValueScalePosition ValueScalePosition
        {
            // Only stored; this class does not move the scales when the position changes.
            get { return mValueScalePosition; }
            set { mValueScalePosition = value; }
        }

        [PropertyConfig("Auto-Scale Prices", "Whether to auto-center the price scale when the time scale is scrolled.", Restorable = false)]
        public bool AutoScalePrices
        {
            get { return mAutoScalePrices; }
            set
            {
                // Work happens only on an actual change, so setting the same value again causes no
                // reset and no refresh.
                if (mAutoScalePrices != value)
                {
                    mAutoScalePrices = value;

                    // Turning auto-scale on resets the value scales. Turning it off keeps their
                    // current positions and only refreshes.
                    if (mAutoScalePrices)
                    {
                        mChart.ResetScalePositions(ScaleReset.ValueScales);
                    }

                    mChart.Refresh();
                }
            }
        }

        /// <summary>
        /// The attribute limits the editor to 0 through 80 percent, while the setter stores
        /// whatever int it receives.
        /// </summary>
        [PropertyConfig("Auto-Scale Margin", "Percent of scale space to reserve for margin.", MinValue = 0.0f, MaxValue = 80.0f)]
        [DefaultValue(10)]
        public int AutoScaleMargin
        {
            get { return mAutoScaleMargin; }
            set
            {
                // Same change guard as AutoScalePrices. For example, 10 to 20 with auto-scale on
                // resets the value scales and then refreshes, while 10 to 10 does nothing.
                if (mAutoScaleMargin != value)
                {
                    mAutoScaleMargin = value;

                    // The margin only reshapes the scales while auto-scale is on. Otherwise the
                    // chart just refreshes and the new margin waits until auto-scale is next
                    // enabled.
                    if (mAutoScalePrices)
                    {
                        mChart.ResetScalePositions(ScaleReset.ValueScales);
                    }

                    mChart.Refresh();
                }
            }
        }

        #region Settlement Prices

        [PropertyConfig("Display Settlement Prices", "Whether to display prices on the chart or not.")]
        [DefaultValue(false)]
        public bool DisplaySettlementPrices
        {
            get { return mDisplaySettlementPrices; }
            // Stored only, like the other settlement and highlight settings in this region.
            set { mDisplaySettlementPrices = value; }
        }

        /// <summary>
        /// It has no DefaultValue attribute, unlike its neighbours. The initial value comes from
        /// the field initializer.
        /// </summary>
        [PropertyConfig("Settlement Price Color", "The color to use when painting settlement prices.")]
        public Color SettlementColor
        {
            get { return mSettlementPriceColor; }
            set { mSettlementPriceColor = value; }
        }

        [PropertyConfig("Highlight Last Trade", "Whether to highlight the last trade on the chart  price scale or not.")]
        [DefaultValue(true)]
        public bool HighlightLastTrade
        {
            get { return mHighlightLastTrade; }
            set { mHighlightLastTrade = value; }
        }

        #endregion

        #region Trade Day Highlights

        [PropertyConfig("Highlight Trade Days", "Whether to highlight trade days in the chart background or not.")]
        [DefaultValue(true)]
        public bool HighlightTradeDays
        {
            get { return mHighlightTradeDays; }
            // Stored only. The method used is chosen separately by TradeDayHighlight.
            set { mHighlightTradeDays = value; }
        }

        [PropertyConfig("Trade Day Highlight", "How to highlight the trade days.")]
        [DefaultValue(TradeDayHighlightMethod.Background)]
        public TradeDayHighlightMethod TradeDayHighlight
        {
            get { return mTradeDayHighlight; }
            // Only matters when HighlightTradeDays is on; both values are kept regardless.
            set { mTradeDayHighlight = value; }
        }

        #endregion

        #region Crosshairs

        [PropertyConfig("Crosshairs", "Whether to draw crosshairs on the chart.")]
        [DefaultValue(true)]
        public bool DrawCrosshairs
        {
            get { return mDrawCrosshairs; }
            set
            {
                // Like WindowName, every set notifies the chart, whether or not the value changed.
                mDrawCrosshairs = value;
                mChart.OnChartConfigChanged();
            }
        }

        [PropertyConfig("Crosshair Color", "The color to draw the crosshairs.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color CrosshairColor
        {
            get { return mCrosshairColor; }
            // Stored only. Color and thickness changes do not notify the chart the way
            // DrawCrosshairs does.
            set { mCrosshairColor = value; }
        }

        /// <summary>
        /// The editor limits the thickness to 1 through 20; the setter itself stores any int.
        /// </summary>
        [PropertyConfig("Crosshair Thickness", "Thickness of the crosshair line.", MinValue = 1, MaxValue = 20)]
        [DefaultValue(1)]
        public int CrosshairThickness
        {
            get { return mCrosshairThickness; }
            set { mCrosshairThickness = value; }

        }

        [PropertyConfig("Crosshair Labels","Whether to draw time and value scale labels with the crosshair tool.")]
        [UserLevel(ConfigUserLevel.Advanced)]
        [DefaultValue(true)]
        public bool DrawCrosshairLabels
        {
            // Marked Advanced, so it is grouped with the buffered-graphics option rather than the
            // basic crosshair settings.
            get { return mDrawCrosshairLabels; }
            set { mDrawCrosshairLabels = value; }
        }

        [PropertyConfig("Global Crosshairs", "Whether to enable global crosshairs or not.")]
        [DefaultValue(false)]
        public bool GlobalCrosshairs
        {
            get { return mGlobalCrosshairs; }
            set
            {
                // This writes the shared static field, so every instance's getter sees the new
                // value at once. Only this instance's chart is told, through
                // OnGlobalSettingsChanged.
                mGlobalCrosshairs = value;
                mChart.OnGlobalSettingsChanged();
            }
        }

        #endregion

        #region Quality

        [PropertyConfig("High Quality Rendering", "Whether to use anti-aliasing for high-quality rendering or not.", 4)]
        [DefaultValue(true)]
        public bool HighQualityRendering
        {
            // The property name differs from its backing field: it reads and writes
            // mUseAntiAliasing.
            get { return mUseAntiAliasing; }

            set { mUseAntiAliasing = value; }
        }

        #endregion

        // Display Item
        [PropertyConfig("Display Summaries", "Whether to display study summary values on the chart or not.", RestoreOnly = true, CustomGroup = "Chart Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummaries
        {
            // A derived view of SummaryDisplay with no field of its own. Always and OnHover both
            // read as true; only Never reads false.
            get { return SummaryDisplay != SummaryDisplayOption.Never; }
            // Writing true forces Always, so an OnHover setting becomes Always after a true write.
            // Writing false gives Never. Because it shares SummaryDisplay's storage, the two can
            // never disagree.
            set { SummaryDisplay = (value ? SummaryDisplayOption.Always : SummaryDisplayOption.Never); }
        }

        #region Net Change Display

        [PropertyConfig("Display Net Change", "Whether to display net change on the chart or not.", CustomGroup = "Market Summaries")]
        [DefaultValue(true)]
        public bool DisplayNetChange
        {
            get { return mDisplayNetChange; }
            // Stored only. It shares the Market Summaries group with the market high, low and
            // volume toggles.
            set { mDisplayNetChange = value; }
        }

        [PropertyConfig("Display Net Change Percent", "Whether to display net change percent on the chart or not.", CustomGroup = "Market Summaries")]
        [DefaultValue(true)]
        public bool DisplayNetChangePercent
        {
            get { return mDisplayNetChangePercent; }
            set { mDisplayNetChangePercent = value; }
        }

        #endregion

        #region IConfigurable implementation

        /// <summary>
        /// The name and category are fixed. ObjectId is the per-instance Guid, so only the id tells
        /// instances apart.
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
            get { return "General"; }
        }

        /// <summary>
        /// Returns true to hide a property. Only TitlebarStyle is ever hidden, and only when the
        /// theme does not show a custom titlebar. The name match is exact and case-sensitive, so
        /// "titlebarstyle" is never hidden.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "TitlebarStyle" && Theme.ShowCustomTitlebar == false) return true;
            return false;
        }

        /// <summary>
        /// Every property is reported as enabled, whatever name is passed.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            return true;
        }
        #endregion
    }
}
