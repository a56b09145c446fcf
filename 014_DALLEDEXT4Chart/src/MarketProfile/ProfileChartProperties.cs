/*
 * Holds the display settings for a market profile chart and exposes them to a configuration editor
 * through IConfigurable and per-property PropertyConfig attributes. Each property with a
 * DefaultValue attribute is a plain get/set over a backing field that starts at that same default,
 * and ThemeDefaultValue attributes give other defaults per theme name. The constructor links the
 * two button properties to callbacks on the owning chart. FilterProperty reads the assigned Theme
 * to decide whether the titlebar style entry applies. The toggle methods flip their flags through
 * the public setters.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile
{
  /// <summary>
  /// Display properties related to the overall chart.
  /// </summary>
  [ConfigurableAttribute( "General", "General properties that apply to chart as a whole." )]
  class ProfileChartProperties : IConfigurable
  {
    /// <summary>
    /// Each instance gets a fresh Guid at construction, so ObjectId differs between instances and
    /// nothing here keeps it across runs.
    /// </summary>
    private Guid      mId = Guid.NewGuid();

    /// <summary>
    /// Starts as an EmptyThemeStyles object rather than null, so FilterProperty can read
    /// ShowCustomTitlebar before any theme is assigned.
    /// </summary>
    public IThemeStyles Theme { get; set; } = new EmptyThemeStyles();

    /// <summary>
    /// The chart must be non-null, because its OnSetDefaultWindow and OnSaveCopy methods are
    /// captured as the button callbacks; the button labels are looked up through ResourceManager
    /// under this type.
    /// </summary>
    public ProfileChartProperties( ProfileChart chart )
    {
      mDefaultWindowValue = new ButtonValue( ResourceManager.GetResourceString(this.GetType(), "Save as Default"), chart.OnSetDefaultWindow);
      mSaveCopyValue = new ButtonValue( ResourceManager.GetResourceString(this.GetType(), "Save Copy"), chart.OnSaveCopy);
    }

    /// <summary>
    /// Backs DisplayTheme, which has no DefaultValue attribute and is marked NonUser, so it is
    /// recorded state rather than an ordinary user option.
    /// </summary>
    private string mDisplayTheme = string.Empty;

    private Color		mPlotBackgroundColor = Color.White;
    private bool		mShowGridlines = true;
    private Color		mGridlineColor = Color.LightGray;
    private ValueScalePosition mPriceScalePosition = ValueScalePosition.Both;
    private bool    mSingleProfileView = false;
    private bool    mAutoScrollPriceScale = false;
    private bool    mTimeScaleVisible = true;
    private bool    mTimelineVisible = false;
    private bool    mDrawCrosshairs = true;
    private bool    mUseAntiAliasing = false;

    private bool    mShowProfileSummaries = true;
    /// <summary>
    /// The editor is given bounds of 2 to 24 by the attribute on SummaryTextSize, but the setter
    /// stores whatever value it receives.
    /// </summary>
    private int     mSummaryTextSize = 7;

    private bool    mHighlightLastTrade = true;
    private bool    mHighlightPOC = true;
    private bool    mHighlightPOCvo = true;

    /// <summary>
    /// Both button values are created once in the constructor and exposed only through getters, so
    /// callers cannot replace them.
    /// </summary>
    private ButtonValue   mDefaultWindowValue;       
    private ButtonValue   mSaveCopyValue;       

    [PropertyConfig( "Titlebar Style", "<h4>TITLEBAR STYLE</h4><hr><p>A style to be applied to the titlebar of windows representing a specific contract.</p>" )]
    public ITitlebarStyle TitlebarStyle { get; set; } = new EmptyTitlebarStyle();

    /// <summary>
    /// Marked Restorable = false, like SaveCopy, because it carries an action rather than a stored
    /// setting.
    /// </summary>
    [PropertyConfig("Layout", "Sets the default window.", Restorable = false)]
    public ButtonValue DefaultWindow { get { return mDefaultWindowValue; } }

    [PropertyConfig("Save", "Saves a copy of the window settings.", 0, Restorable = false)]
    public ButtonValue SaveCopy { get { return mSaveCopyValue; } }

    [PropertyConfig("Display Theme", "The display theme last set.")]
    [UserLevel(ConfigUserLevel.NonUser)]
    public string DisplayTheme
    {
      get { return mDisplayTheme; }
      set { mDisplayTheme = value; }
    }

    [PropertyConfig( "Background Color", "Sets the chart background color." )]
    [DefaultValue( typeof( Color ), "White" )]
    [ThemeDefaultValue("", typeof(Color), "White")]
    [ThemeDefaultValue("Dark", typeof(Color), "Black")]
    public Color PlotBackgroundColor
    {
      // With a theme named "Dark" the attribute default becomes Black instead of White.
      get { return mPlotBackgroundColor; }
      set { mPlotBackgroundColor = value; }
    }

    [PropertyConfig( "Show Gridlines", "Whether to display gridlines or not." )]
    [DefaultValue( true )]
    public bool ShowGridlines
    {
      get { return mShowGridlines; }
      set { mShowGridlines = value; }
    }

    [PropertyConfig( "Gridline Color", "Sets the color for the gridlines." )]
    [DefaultValue( typeof( Color ), "LightGray" )]
    [ThemeDefaultValue("", typeof(Color), "WhiteSmoke")]
    [ThemeDefaultValue("Dark", typeof(Color), "#333333")]
    public Color GridlineColor
    {
      get { return mGridlineColor; }
      set { mGridlineColor = value; }
    }

    [PropertyConfig( "Price Scale Position", "Whether to display the price scales on the left or right or the charts." )]
    [DefaultValue( ValueScalePosition.Both )]
    public ValueScalePosition PriceScalePosition
    {
      get { return mPriceScalePosition; }
      set { mPriceScalePosition = value; }
    }

    [PropertyConfig( "Single Profile View", "Whether to use the single-profile view.", HotKey = "Z" )]
    [DefaultValue( false )]
    public bool SingleProfileView
    {
      get { return mSingleProfileView; }
      set { mSingleProfileView = value; }
    }

    [PropertyConfig( "Auto-Scroll Prices", "Whether to auto-center the price scale when the time scale is scrolled.", HotKey = "A" )]
    [DefaultValue( false )]
    public bool AutoScrollPriceScale
    {
      get { return mAutoScrollPriceScale; }
      set { mAutoScrollPriceScale = value; }
    }

    [PropertyConfig( "Show Time Scale", "Whether the time scale is visible or hidden." )]
    [DefaultValue( true )]
    public bool TimeScaleVisible
    {
      get { return mTimeScaleVisible; }
      set { mTimeScaleVisible = value; }
    }

    [PropertyConfig( "Show Timeline", "Whether the timeline is visible or hidden." )]
    [UserLevel(ConfigUserLevel.Developer)]
    [DefaultValue( false )]
    public bool TimelineVisible
    {
      get { return mTimelineVisible; }
      set { mTimelineVisible = value; }
    }

    [PropertyConfig( "Show Crosshairs", "Whether or not to show the crosshairs.", HotKey = "X")]
    [DefaultValue( true )]
    public bool ShowCrosshairs
    {
      // The public name ShowCrosshairs is backed by mDrawCrosshairs; the names differ but hold one
      // value.
      get { return mDrawCrosshairs; }
      set { mDrawCrosshairs = value; }
    }

    [PropertyConfig("High Quality Rendering", "Whether to use anti-aliasing for high-quality rendering or not.")]
    [UserLevel(ConfigUserLevel.Advanced)]
    [DefaultValue(false)]
    public bool HighQualityRendering
    {
      // HighQualityRendering is stored in mUseAntiAliasing, so true here turns on anti-aliasing.
      get { return mUseAntiAliasing; }
      set { mUseAntiAliasing = value; }
    }

    // Set whether to show the summary boxes or not.
    [PropertyConfig("Show Profile Summaries", "Whether to show the profile summary info boxes or not.", HotKey = "I")]
    [DefaultValue(true)]
    public bool ShowProfileSummaries
    {
      get { return mShowProfileSummaries; }
      set { mShowProfileSummaries = value; }
    }

    [PropertyConfig("Summary Text Size", "The size to draw the summary text.", 2, MinValue = 2, MaxValue = 24)]
    [DefaultValue(7)]
    public int SummaryTextSize
    {
      get { return mSummaryTextSize; }
      set { mSummaryTextSize = value; }
    }

    [PropertyConfig("Highlight Last Trade", "Whether to highlight the last trade on the chart price scale or not.", 3)]
    [DefaultValue(true)]
    public bool HighlightLastTrade
    {
      get { return mHighlightLastTrade; }
      set { mHighlightLastTrade = value; }
    }

    [PropertyConfig("Highlight POC", "Whether to highlight the current POC on the chart price scale or not.", 3)]
    [DefaultValue(true)]
    public bool HighlightPOC
    {
      get { return mHighlightPOC; }
      set { mHighlightPOC = value; }
    }

    [PropertyConfig("Highlight POCvo", "Whether to highlight the current POCvo on the chart price scale or not.", 3)]
    [DefaultValue(true)]
    public bool HighlightPOCvo
    {
      get { return mHighlightPOCvo; }
      set { mHighlightPOCvo = value; }
    }

    public void ToggleShowCrosshairs()
    {
      // Going through the property instead of the field keeps any later logic added to the setter
      // in effect; for example, true becomes false.
      ShowCrosshairs = !ShowCrosshairs;
    }

    public void ToggleShowProfileSummaries()
    {
      ShowProfileSummaries = !ShowProfileSummaries;
    }

    #region IConfigurable Members

    public string ObjectName
    {
      // A fixed name, so every instance reports "Market Profile" whatever its chart.
      get { return "Market Profile"; }
    }

    public string ObjectId
    {
      // Returns the Guid from construction in its standard text form.
      get { return mId.ToString(); }
    }

    public string Category
    {
      get { return "General"; }
    }

    /// <summary>
    /// Returns true only for the name "TitlebarStyle" while the current Theme reports
    /// ShowCustomTitlebar as false; for example, with the default EmptyThemeStyles that outcome
    /// depends on its ShowCustomTitlebar value, and any other property name returns false.
    /// </summary>
    public bool FilterProperty(string propertyname)
    {
      if (propertyname == "TitlebarStyle" && !Theme.ShowCustomTitlebar)
        return true;

      return false;
    }

    public bool IsEnabled( string propertyname )
    {
      // Every property is reported enabled whatever name is passed, including names that match no
      // property.
      return true;
    }

    #endregion
  }

} // end of namespace MarketProfile
