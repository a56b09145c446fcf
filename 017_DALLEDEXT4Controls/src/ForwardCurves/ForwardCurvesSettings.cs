/*
 * Holds the forward-curves window settings that the configuration framework reads through the
 * PropertyConfig, DefaultValue and UserLevel attributes on each property. The properties fall into
 * table ("Prices"), chart ("Chart"), theme-colour and window groups. The constructor builds two
 * ButtonValue properties whose lambdas forward to the settable OnDefaultWindowAction and
 * OnSaveCopyAction callbacks. The IConfigurable and IMatrixItemSettings members are fixed
 * expressions; the only exception is LastTradeDisplay, which is derived from GridShowTTV.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Controls.SpreadMatrix;

namespace DALLEDEX.T4Controls.ForwardCurves
{
    using UserLevelAttribute = DALLEDEX.T4Controls.SpreadMatrix.UserLevelAttribute;
    using PriceDisplayMode = DALLEDEX.T4Controls.SpreadMatrix.PriceDisplayMode;

    /// <summary>
    /// UserDefaults is set to false on the class-level Configurable attribute that names the
    /// "General" category. Category also returns "General" further down.
    /// </summary>
    [ConfigurableAttribute("General", "General properties for this forward curve window.", UserDefaults = false)]
    public sealed class ForwardCurvesSettings : IConfigurable, IMatrixItemSettings
    {
        #region Action Callbacks

        // Put property callbacks here.
        public Action OnDefaultWindowAction { get; set; }
        /// <summary>
        /// Both callbacks may stay null. The button lambdas use ?.Invoke, so a click with no
        /// callback assigned does nothing. A callback assigned after construction is still picked
        /// up, because it is read when the button fires.
        /// </summary>
        public Action OnSaveCopyAction { get; set; }

        #endregion

        /// <summary>
        /// Each new instance gets its own Guid. ObjectId returns it as a string, so two settings
        /// objects created separately report different ObjectIds.
        /// </summary>
        private Guid mId = Guid.NewGuid();


        #region Categories

        /// <summary>
        /// NonUser level, and it has no DefaultValue attribute. The initializer starts it as an
        /// empty string.
        /// </summary>
        [PropertyConfig("Display Theme", "The display theme last set."), UserLevel(ConfigUserLevel.NonUser)]
        public string DisplayTheme { get; set; } = string.Empty;

        /// <summary>
        /// Display is a flags enum, so this default is Outrights (0x01) | CalendarSpreads (0x02) =
        /// 0x03, meaning both kinds are selected.
        /// </summary>
        [PropertyConfig("Table Display", "What to display in the table.", CustomGroup = "Prices"), DefaultValue(Display.Outrights | Display.CalendarSpreads)]
        public Display TableDisplay { get; set; } = Display.Outrights | Display.CalendarSpreads;

        /// <summary>
        /// The DefaultValue attribute and the initializer both give PriceOnly. Keep the two in step
        /// when changing either one.
        /// </summary>
        [PropertyConfig("Prices/Volumes", "Whether to display prices and volume or just prices.", CustomGroup = "Prices"), DefaultValue(MarketDisplay.PriceOnly)]
        public MarketDisplay BidOfferDisplay { get; set; } = MarketDisplay.PriceOnly;

        /// <summary>
        /// The editor limits this to 3..48 months. The DefaultValue attribute matches the
        /// initializer's 6.
        /// </summary>
        [PropertyConfig("Display Months", "How many months to display in the table.", CustomGroup = "Prices", MinValue = 3, MaxValue = 48), DefaultValue(6)]
        public int GridMonths { get; set; } = 6;

        /// <summary>
        /// GridShowTTV also drives LastTradeDisplay below. Changing this default therefore changes
        /// that derived value as well.
        /// </summary>
        [PropertyConfig("Display Total Traded", "Whether to display total traded volume in the table.", CustomGroup = "Prices"), DefaultValue(TTVDisplay.None)]
        public TTVDisplay GridShowTTV { get; set; } = TTVDisplay.None;

        [PropertyConfig("Display Open Interest", "Whether to display open interest in the table.", CustomGroup = "Prices"), DefaultValue(false)]
        public bool GridShowOpenInterest { get; set; } = false;

        [PropertyConfig("Display Settlement Price", "Whether to display settlment price in the table.", CustomGroup = "Prices"), DefaultValue(false)]
        public bool GridShowSettlement { get; set; } = false;

        [PropertyConfig("Display Net Change", "Whether to display net change in the table.", CustomGroup = "Prices"), DefaultValue(false)]
        public bool GridDisplayNetChange { get; set; } = false;

        [PropertyConfig("Display % Net Change", "Whether to display % net change in the table.", CustomGroup = "Prices"), DefaultValue(false)]
        public bool GridDisplayPercentNetChange { get; set; } = false;

        /// <summary>
        /// PositionDisplay is not declared among the enums in this class; its None value is used as
        /// the default.
        /// </summary>
        [PropertyConfig("Display Positions", "Whether to display the new positions in the table.", CustomGroup = "Prices"), DefaultValue(PositionDisplay.None)]
        public PositionDisplay GridDisplayPositions { get; set; } = PositionDisplay.None;

        /// <summary>
        /// This uses the same flags enum as TableDisplay, so the chart and the table choose
        /// outrights and calendar spreads independently.
        /// </summary>
        [PropertyConfig("Chart Display", "What charts to display.", CustomGroup = "Chart"), DefaultValue(Display.Outrights | Display.CalendarSpreads)]
        public Display ChartDisplay { get; set; } = Display.Outrights | Display.CalendarSpreads;

        /// <summary>
        /// Same 3..48 editor range as GridMonths; the initializer and the attribute both
        /// give 12.
        /// </summary>
        [PropertyConfig("Chart Months", "How many months to display in the chart.", CustomGroup = "Chart", MinValue = 3, MaxValue = 48), DefaultValue(12)]
        public int ChartMonths { get; set; } = 12;

        /// <summary>
        /// ValueAxisPosition gives four choices: Left, Right, Both or Hidden.
        /// </summary>
        [PropertyConfig("Price/Value Axis Position", "Where to display the price/value axes on the charts.", CustomGroup = "Chart"), DefaultValue(ValueAxisPosition.Left)]
        public ValueAxisPosition AxisPosition { get; set; } = ValueAxisPosition.Left;

        [PropertyConfig("Plot Last Trade Prices", "Whether to plot the last trade prices on the chart.", CustomGroup = "Chart"), DefaultValue(true)]
        public bool PlotLastTrade { get; set; } = true;

        [PropertyConfig("Plot Settlement Prices", "Whether to plot the settlment prices on the chart.", CustomGroup = "Chart"), DefaultValue(true)]
        public bool PlotSettlments { get; set; } = true;

        [PropertyConfig("Plot Best Bid Prices", "Whether to plot the best bid prices on the chart.", CustomGroup = "Chart"), DefaultValue(false)]
        public bool PlotBestBids { get; set; } = false;

        [PropertyConfig("Plot Best Offer Prices", "Whether to plot the best offer prices on the chart.", CustomGroup = "Chart"), DefaultValue(false)]
        public bool PlotBestOffers { get; set; } = false;

        /// <summary>
        /// VolumeDisplay offers Underlay (the default), Indicator or None.
        /// </summary>
        [PropertyConfig("Display Volume", "Whether to display volume on the charts.", CustomGroup = "Chart"), DefaultValue(VolumeDisplay.Underlay)]
        public VolumeDisplay ShowVolume { get; set; } = VolumeDisplay.Underlay;

        /// <summary>
        /// "Display Net Change" is also the display name of GridDisplayNetChange. The two are told
        /// apart by CustomGroup ("Chart" here, "Prices" there).
        /// </summary>
        [PropertyConfig("Display Net Change", "Whether to display net change on the charts.", CustomGroup = "Chart"), DefaultValue(NetChangeDisplay.NetChange)]
        public NetChangeDisplay ShowNetChange { get; set; } = NetChangeDisplay.NetChange;

        /// <summary>
        /// The Dark theme entry gives Black. The other ThemeDefaultValue entry and the plain
        /// DefaultValue both give White, matching the initializer.
        /// </summary>
        [PropertyConfig("Background Color", "Sets the chart background color."), UserLevel(ConfigUserLevel.NonUser), DefaultValue(typeof(Color), "White"), ThemeDefaultValue("", typeof(Color), "White"), ThemeDefaultValue("Dark", typeof(Color), "Black")]
        public Color PlotBackgroundColor { get; set; } = Color.White;

        /// <summary>
        /// As with the background colour, the Dark theme entry gives its own colour string.
        /// DefaultValue and the initializer both give WhiteSmoke.
        /// </summary>
        [PropertyConfig("Gridline Color", "Sets the color for the gridlines."), UserLevel(ConfigUserLevel.NonUser), DefaultValue(typeof(Color), "WhiteSmoke"), ThemeDefaultValue("", typeof(Color), "WhiteSmoke"), ThemeDefaultValue("Dark", typeof(Color), "#202020")]
        public Color GridlineColor { get; set; } = Color.WhiteSmoke;

        /// <summary>
        /// This is a percentage of the height, limited to 0..30. Restorable = false and the NonUser
        /// level are set on it. The fully qualified DefaultValue(10) below is the same attribute
        /// the other properties use.
        /// </summary>
        [PropertyConfig("Price Scale Margin", "How much of the scale to reserve as margin as a % of the height.", CustomGroup = "Developer", MinValue = 0, MaxValue = 30, Restorable = false), UserLevel(ConfigUserLevel.NonUser)]
        [System.ComponentModel.DefaultValue(10)]
        public int ScaleMargin { get; set; } = 10;

        #endregion

        /// <summary>
        /// The ButtonValue properties have private setters, so this constructor is the only place
        /// shown where they are assigned.
        /// </summary>
        public ForwardCurvesSettings()
        {
            // The button label is fetched through ResourceManager.GetResourceString with this type
            // and the English text as the lookup key.
            DefaultWindow = new ButtonValue(ResourceManager.GetResourceString(typeof(ForwardCurvesSettings), "Save as Default"),
                () => { OnDefaultWindowAction?.Invoke(); });

            SaveCopy = new ButtonValue(ResourceManager.GetResourceString(typeof(ForwardCurvesSettings), "Save Copy"),
                () => { OnSaveCopyAction?.Invoke(); });
        }


        /// <summary>
        /// All visible windows that get saved must have a custom name.
        /// </summary>
        [PropertyConfig("Name", "Custom name for this window.", CustomGroup = "Window"), DefaultValue("")]
        public string WindowName { get; set; }

        /// <summary>
        /// Updates the user's default layout for this control with the window's current settings.
        /// Only visible windows get default layout saves.
        /// </summary>
        [PropertyConfig("Layout", "Sets the default window.", CustomGroup = "Window", Restorable = false)]
        public ButtonValue DefaultWindow { get; private set; }

        /// <summary>
        /// Saves a copy of the setting under a different name. Only visible windows get default layout saves.
        /// </summary>
        [PropertyConfig("Save", "Saves a copy of the window settings.", CustomGroup = "Window", Restorable = false)]
        public ButtonValue SaveCopy { get; private set; }


        /// <summary>
        /// Implemented IMatrixItemSettings
        /// </summary>
        public PriceDisplayMode OutrightPriceDisplayMode => PriceDisplayMode.Price;
        public PriceDisplayMode SpreadPriceDisplayMode => PriceDisplayMode.Price;
        /// <summary>
        /// The last trade shows price only when GridShowTTV is WithLastTrade; every other value
        /// gives PriceAndVolume. For example, the default None yields PriceAndVolume, and OwnRow
        /// does the same.
        /// </summary>
        public MarketDisplay LastTradeDisplay => GridShowTTV == TTVDisplay.WithLastTrade ? MarketDisplay.PriceOnly : MarketDisplay.PriceAndVolume;
        /// <summary>
        /// This returns a constant false for every instance, whatever the other settings are.
        /// </summary>
        public bool HighlightSpreadMarketslastTrade => false;

        #region IConfigurable Members

        public string ObjectName => "Forward Curves";

        public string ObjectId => mId.ToString();

        public string Category => "General";

        /// <summary>
        /// It returns false for every property name it is given.
        /// </summary>
        public bool FilterProperty(string propertyname) => false;

        /// <summary>
        /// It returns true for every property name it is given.
        /// </summary>
        public bool IsEnabled(string propertyname) => true;

        #endregion

        #region Individual Property Enumeration Classes

        /// <summary>
        /// The values are single bits, so they can be OR-ed. For example, 0x01 | 0x02 = 0x03 stores
        /// both choices in one field.
        /// </summary>
        [Flags]
        public enum Display
        {
            [Description("Outrights")]
            Outrights = 0x01,
            [Description("Calendar Spreads")]
            CalendarSpreads = 0x02,
        }

        /// <summary>
        /// The numeric values are given explicitly, so reordering the members does not change the
        /// number each one stands for.
        /// </summary>
        public enum ValueAxisPosition
        {
            Left = 0,
            Right = 1,
            Both = 2,
            Hidden = 3,
        }

        /// <summary>
        /// The Description attributes hold the display text; None is the last value, 2.
        /// </summary>
        public enum VolumeDisplay
        {
            [Description("As Underlay")]
            Underlay = 0,
            [Description("As Indicator Chart")]
            Indicator = 1,
            [Description("Not Displayed")]
            None = 2,
        }

        public enum NetChangeDisplay
        {
            [Description("Net Change")]
            NetChange = 0,
            [Description("% Net Change")]
            Percent = 1,
            [Description("Not Displayed")]
            None = 2,
        }

        /// <summary>
        /// WithLastTrade (1) is the only value that LastTradeDisplay checks for.
        /// </summary>
        public enum TTVDisplay
        {
            [Description("None")]
            None = 0,
            [Description("With Last Trade")]
            WithLastTrade = 1,
            [Description("Separate Row")]
            OwnRow = 2,
        }

        #endregion
    }
}
