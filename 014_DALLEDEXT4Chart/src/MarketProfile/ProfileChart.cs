using System;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using System.Configuration;
using System.Xml;
using System.Reflection;

using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketData.Dummy;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Chart.MarketProfile.Collections;
using DALLEDEX.T4Chart.MarketProfile.Scales;
using DALLEDEX.T4Chart.MarketProfile.Settings;
using DALLEDEX.T4Chart.Printing;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.UserObjects;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Configuration.GridEditors;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Chart.MarketProfile
{
	/// <summary>
	/// Main control for the Profile Chart.
	/// </summary>
	public class ProfileChart : Control, IConfigHost, IOutputRenderer
	{
		#region CONSTANTS

		// Used to prevent scales from being rendered over other charts.
		private const int ChartMargin = 1; 

		#endregion

		#region MEMBERS

		/// <summary>
		/// Starts as a placeholder market so members that read mMarket have an object before
		/// LoadMarket runs; Reset puts a new placeholder back.
		/// </summary>
		private IMarket mMarket = new DummyMarket();
		private ProfileChartProperties mChartProperties;
		private ProfileProperties mProfileProperties = new ProfileProperties();
		private ProfileDisplayProperties mDisplayProperties = new ProfileDisplayProperties();
		private SummarySettings mSummarySettings = new SummarySettings();
		private ProfileSummarySettings mProfileSummarySettings = new ProfileSummarySettings();
		private PriceSummarySettings mPriceSummarySettings = new PriceSummarySettings();
		private LetterSummarySettings mLetterSummarySettings = new LetterSummarySettings();
		private TPOSummarySettings mTPOSummarySettings = new TPOSummarySettings();
		private Action<List<ConfigParameter>> mGetAdditionalConfigParameters;

		private ConfigUserLevel mConfigUserLevel = ConfigUserLevel.Basic;

		private ChartLayout mLayout = null;
        private TimeScale mTimeScale;
        private PriceScale mPriceScale;
		private HostData mHostData = null;
        private HostMarketHandler mMarketHandler = null;
		/// <summary>
		/// Holds the profiles ordered by Profile.ProfileComparer. A profile's sort key depends on
		/// its layout, so a profile must be taken out before anything that changes its layout and
		/// added back afterwards.
		/// </summary>
		private TreeSet mProfileCollection;
		/// <summary>
		/// While this is nonzero, DoRefresh and OnPaint return without painting. DoRefresh still
		/// rebuilds the layout when asked.
		/// </summary>
		private int mBeginUpdateCounter = 0;
		private bool mShowLiveTrades = true;
		private List<IObjectRegion> mObjectRegions = new List<IObjectRegion>();
		private List<IObjectRegion> mProfileRegions = new List<IObjectRegion>();
		private Price? mMouseTrackPrice = new Price?();
		private Point mMenuPosition = Point.Empty;
        
        private Timeline mTimeline = new Timeline();

		/// <summary>
		/// Settings for custom profiles (merged sessions, or a split mode that differs from the
		/// global one). They are kept apart so every rebuild of the profile list can apply them
		/// again.
		/// </summary>
		private List<ProfileSettings> mReservedProfiles = new List<ProfileSettings>();

		private IMouseHandler mMouseTarget = null;

		private ChartState mChartState = ChartState.NoData;
		private System.Windows.Forms.Timer mAnimationTimer;
		private int mAnimationInterval = 100; // 10fps timer.
		private DateTime mAnimStart = DateTime.MinValue;

		private System.Windows.Forms.Timer mFlushTimer;
		private int mFlushTimerInterval = 100;

		private enum MouseMode
        {
		    None,
            DraggingChart,
            ScalingChart
        }
		MouseMode mMouseMode = MouseMode.None;

        private ConfigContext mConfigContext = null;
		
		// Double buffering data members.
		BufferedGraphicsContext mBufferContext = null; 
		BufferedGraphics mBackBuffer = null;
		/// <summary>
		/// True once the back buffer holds a full frame. When it is false, the next paint clears
		/// the buffer and draws the scales again.
		/// </summary>
		bool mBackBufferCurrent = false;

		private IConfigHost mThemeConfigHost = null;

		#endregion

		public ProfileChart()
		{
			// ResizeRedraw and AllPaintingInWMPaint need to be set so the atttributes initialize properly.
			// when the designer loads the control.
			if (!DesignMode)
			{
				// Without UserPaint and AllPaintingInWmPaint, the system would erase the
				// background separately and the double-buffered frame would flicker.
				SetStyle(ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint, true);
			}

			mBufferContext = new BufferedGraphicsContext();

			//////////////////////////////////////////////////////////////////////////
			// Initialize property grid hooks used by the ConfigUtil machinery.
			InitializeConfgContext();
			//////////////////////////////////////////////////////////////////////////


			mChartProperties = new ProfileChartProperties(this);

			mPriceScale = new DALLEDEX.T4Chart.MarketProfile.Scales.PriceScale(this);
            mPriceScale.ScaleScrolled += new EventHandler(Scale_ScaleScrolled);

			mTimeScale = new DALLEDEX.T4Chart.MarketProfile.Scales.TimeScale(this);
            mTimeScale.ScaleScrolled += new EventHandler(Scale_ScaleScrolled);

			mProfileCollection = new TreeSet(new Profile.ProfileComparer());
			// When two profiles compare as equal, the second is dropped without an error. An
			// AddItem that collides with an existing key is lost silently.
			mProfileCollection.DuplicateHandling = TreeSet.OnDuplicate.Ignore;
			 
			// Attach event handler that will create the context menu on demand.
			ContextMenuStrip = new ContextMenuStrip();
			ContextMenuStrip.Opening += new CancelEventHandler(ContextMenuStrip_Opening);

			// Create the flush timer.
			mFlushTimer = new Timer();
			mFlushTimer.Tick += new EventHandler(mFlushTimer_Tick);
			mFlushTimer.Interval = mFlushTimerInterval;

			// Create live update timer.
			mAnimationTimer = new Timer();
			mAnimationTimer.Tick += new EventHandler(mAnimationTimer_Tick);
			mAnimationTimer.Interval = mAnimationInterval;

			// Attach to property change notifications.
			mProfileProperties.SessionsChanged += new EventHandler(mProfileProperties_SessionTimeRangeChanged);
			mProfileProperties.TPOIntervalChanged += new EventHandler(mProfileProperties_TPOIntervalChanged);
			mProfileProperties.ComputationPropertyChanged += new EventHandler(mProfileProperties_ComputationPropertyChanged);
		}

		private void InitializeConfgContext()
		{
            //////////////////////////////////////////////////////////////////////////
            // Initialize ConfigContext object for configuration machinery.
            mConfigContext = new ConfigContext();

			// Set up the localization callback.
			mConfigContext.Localize = new Func<string, string>(s => ResourceManager.GetResourceString(this.GetType(), s));

			// Set up the feature filter callback.
            mConfigContext.MemberFilter += new Func<MemberInfo, FilterReason, ConfigFilter>(delegate(MemberInfo member, FilterReason reason)
			{
				// Only filter properties, not the listing process.
				if (reason == FilterReason.PropertyFilter)
				{
					// Look for a UserLevel restriction defined on the member.
					object[] atts = member.GetCustomAttributes(typeof(UserLevelAttribute), true);
					// An empty attribute array means the member has no user-level restriction, so
					// it is always shown.
					if (atts.Length > 0)
					{
						// Go through attributes to simulate the inheritance hierarchy.
						foreach (UserLevelAttribute ula in atts)
						{
							// Member is filtered when the the configured user level is less
							// than the restriction defined on the member. "You must be this tall
							// to ride the coaster."
							if ((int)ula.UserLevel > (int)ChartSettings.UserRole)
							{
								// We determined that the currently logged in user is not allowed
								// to see this user setting. Tell the property grid not to show it.
								return ConfigFilter.RemoveItem;
							}
						}
					}
				}

				// No decision on this property item; tell the property grid to treat it normally.
				return ConfigFilter.None;
			});

			// Register hook to use a localized color map editor for colors that are Profile-specific.
			// (Using legacy color editor to put more control over the drawing process in the hands 
			// of Profile-specific chart code.)
			mConfigContext.RegisterEditor("MarketProfileSymbolColorEditor", new Func<IGridEditor>(delegate()
			{
				LegacyColorEditor ed = new LegacyColorEditor();
				ed.CustomColorMap += new LegacyColorEditor.CustomColorMapEventHandler(delegate(object sender, LegacyColorEditor.CustomColorMapEventArgs e)
                {
                    e.ColorMap = new MarketProfileColorMap();
                });
				ed.CustomDrawControlContents += new EventHandler<ColorEditorCustomPaintEventArgs>(delegate(object sender, ColorEditorCustomPaintEventArgs e)
				{
					// Insets the chip 3 pixels on every side. For example, a 20x16 cell gives a
					// 14x10 chip.
					Rectangle r = new Rectangle(e.BoundingRect.X + 3, e.BoundingRect.Y + 3, e.BoundingRect.Width - 6, e.BoundingRect.Height - 6);
					MarketProfileColorMap.DrawChip(e.Graphics, r, e.Color, Profile.ColorScheme1);
					e.Graphics.DrawRectangle(Pens.Black, r);
				});
				return ed;
			}));

			// Registry hook to use a localized letter sequence editor for letters with custom editing needs.
			mConfigContext.RegisterEditor("LetterSequenceCombo", new Func<IGridEditor>(delegate()
			{
				// Use a regular combo box editor here.
				ComboBoxEditor ed = new ComboBoxEditor();
				ed.DropDownStyle = ComboBoxStyle.DropDownList;
				ed.InitializeComboItems += new Action(delegate()
				{
					// Grab the currently active letter sequence.
					string letterSeq = ProfileProperties.UseCustomLetterSequence ? ProfileProperties.CustomLetterSequence : Profile.StandardLetterSeq;
					// The letter list begins with an empty entry, so index 0 in the combo box
					// stands for "no letter" rather than the first letter of the sequence.
					List<string> letters = new List<string>();
					
					// Add an empty row for convenience.
					letters.Add(string.Empty);
					
					// Load letters from the currently enabled letter sequence.
					for (int i = 0; i < letterSeq.Length; i++)
					{
						letters.Add(new string(letterSeq[i], 1));
					}
                    
					// Assign the combo box strings.
					ed.Items.Clear();
					ed.Items.AddRange(letters.ToArray());
				});
				return ed;
			}));

            // Attach editor for multisession setting.
            mConfigContext.RegisterEditor("MultiSessionEditor", new Func<IGridEditor>(delegate()
            {
                return new MultiSessionEditor();
            }));

            // Register conversion routines for multi-session encoding.
            mConfigContext.RegisterXMLEncoder<MultiSession>(
                delegate(MultiSession v)
                {
                    List<string> res = new List<string>();
                    foreach (SessionTimeRange str in v) res.Add(str.Encoded());
                    // Joins the encoded sessions with commas. The decoder splits on commas, so an
                    // encoded session must never contain a comma itself.
                    return string.Join(",", res.ToArray());
                },
                delegate(string s)
                {
                    // Split always returns at least one element, even for an empty string. The
                    // empty element is passed to the SessionTimeRange constructor.
                    string[] str = s.Split(',');
                    List<SessionTimeRange> sessList = new List<SessionTimeRange>();
                    foreach (string b in str)
                    {
                        sessList.Add(new SessionTimeRange(b));
                    }
                    if (sessList.Count == 0) return null;
                    return new MultiSession(sessList.ToArray());
                });

            //////////////////////////////////////////////////////////////////////////
		}

		public void RegisterThemeConfigHost(IConfigHost host, Action<CustomDrawGridCellEventArgs> renderer)
		{
			// The editor is registered only when the host changes, so repeat calls with the same
			// host do not register it again.
			if (host != mThemeConfigHost)
			{
				mThemeConfigHost = host;
				mConfigContext.RegisterEditor(typeof(ITitlebarStyle), new Func<IGridEditor>(delegate()
					{
						ConfigurablePopupEditor ed = new ConfigurablePopupEditor(mThemeConfigHost, mConfigContext);
						ed.PopupTipMethod = TipMethod.QuickHelp;
						ed.PopupShowGroups = false;
						ed.PopupAutoSizeForm = true;
						return ed;
					}), renderer);
			}
		}

		protected override void Dispose(bool disposing)
		{
			// Any exception during cleanup is only logged, so base.Dispose always runs.
			try
			{
				// Release the chart timer.
				if (mFlushTimer != null)
				{
					mFlushTimer.Stop();
					mFlushTimer.Tick -= new EventHandler(mFlushTimer_Tick);
					mFlushTimer.Dispose();
					mFlushTimer = null;
				}

				// Release the loading animation timer.
				if (mAnimationTimer != null)
				{
					mAnimationTimer.Stop();
					mAnimationTimer.Tick -= new EventHandler(mAnimationTimer_Tick);
					mAnimationTimer.Dispose();
				}

				// Release the chart live data subscription if it exists.
				if (mMarketHandler != null)
				{
					// Unhooks the handler before disposing, so a late MarketDataLoaded cannot
					// reach a control that is being torn down.
					mMarketHandler.MarketDataLoaded -= new EventHandler(mMarketHandler_MarketDataLoaded);
					mMarketHandler.Dispose();
					mMarketHandler = null;
				}

				// Dispose of the backbuffer and Buffer context if created.
				if (mBackBuffer != null)
				{
					mBackBuffer.Dispose();
					mBackBuffer = null;
				}
				if (mBufferContext != null)
				{
					mBufferContext.Dispose();
					mBufferContext = null;
				}

				// Clean up remainder.
				mHostData = null;
			}
			catch (System.Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.Dispose(), Error on Dispose: {0}", ex);
			}
			base.Dispose(disposing);
		}

		[Browsable(false)]
		internal IMarket Market { get { return mMarket; } }

		[Browsable(false)]
		public ChartState ChartState { get { return mChartState; } }

		/// <summary>
		/// Gets or sets the configuration user level of this chart control.
		/// </summary>
        [Browsable(false)]
		public ConfigUserLevel ConfigurationLevel
		{
			get
			{
				return mConfigUserLevel;
			}
			set
			{
				// NonUser is refused and logged. The level stays as it was and no change event is
				// raised.
				if (value == ConfigUserLevel.NonUser)
				{
					Tracing.ErrorTrace("ProfileChart.ConfigurationLevel_set(), Error: Attempted to set chart configuration level to ConfigUserLevel.NonUser is not allowed.");
				}
				else
				{
					mConfigUserLevel = value;
					OnChartConfigChanged();
				}
			}
		}

        [Browsable(false)]
        public bool HighQualityRendering
        {
            get
            {
                return mChartProperties.HighQualityRendering;
            }
            set
            {
                mChartProperties.HighQualityRendering = value;
                DoRefresh(false);
            }
        }

        [Browsable(false)]
        public bool ShowLiveTrades
        {
            get { return mShowLiveTrades; }
            set { mShowLiveTrades = value; }
        }

		public int MinutesPerSymbol
		{
			get { return mProfileProperties.MinutesPerSymbol; }
		}

		public MultiSession Sessions
		{
			get { return mProfileProperties.Sessions; }
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ITitlebarStyle TitlebarStyle
		{
			get { return mChartProperties.TitlebarStyle; }
			set { mChartProperties.TitlebarStyle = value; }
		}

		internal ProfileChartProperties ChartProperties { get { return mChartProperties; } }

        [Browsable(false)]
		internal ProfileProperties ProfileProperties { get { return mProfileProperties; } }

		internal ProfileDisplayProperties DisplayProperties { get { return mDisplayProperties; } }

		internal SummarySettings SummarySettings { get { return mSummarySettings; } }
		internal ProfileSummarySettings ProfileSummarySettings { get { return mProfileSummarySettings; } }
		internal PriceSummarySettings PriceSummarySettings { get { return mPriceSummarySettings; } }
		internal LetterSummarySettings LetterSummarySettings { get { return mLetterSummarySettings; } }
		internal TPOSummarySettings TPOSummarySettings { get { return mTPOSummarySettings; } }

        internal Price ? MouseTrackPrice { get { return mMouseTrackPrice; } }

		internal bool CrosshairDisplayable
		{
			get
			{
				// MousePosition is in screen coordinates, so it has to be converted before it is
				// tested against ClientRectangle.
				Point mouseLocation = MousePosition;
				mouseLocation = PointToClient(mouseLocation);
				return mMouseTrackPrice != null && this.ClientRectangle.Contains(mouseLocation);
			}
		}

		internal HostData HostData
		{
			get { return mHostData; }
		}

		public void SetThemeStyles(IThemeStyles styles)
		{
            mChartProperties.Theme = styles;
		}

		public void LoadMarket(IMarket market)
		{
			// Reset runs first, so an early return on a null market leaves the chart empty with
			// the placeholder market, not half-loaded.
			Reset();

			if (market == null)
			{
				bool DemoModeEnabled;
				// Running demo mode?
				if (!bool.TryParse(ConfigurationManager.AppSettings["MarketProfileDemoModeEnabled"], out DemoModeEnabled) || DemoModeEnabled == false)
				{
					Tracing.ErrorTrace("ProfileChart.LoadMarket(), null market parameter and demonstration mode is not enabled.");
					return;
				}
			}

			mChartState = ChartState.LoadingData;
			OnChartStateChanged(new ChartStateChangedEventArgs(mChartState));

			// Marks the start of the loading animation. PaintNoData measures the moving dot's
			// position from this time.
			mAnimStart = HighResolutionDateTime.Now;
			mAnimationTimer.Start();

			// market must be null here if demonstration mode is enabled.
			if (market != null) 
			{
				mMarket = market;
			}
			else
			{
				Tracing.InfoTrace("ProfileChart.LoadMarket(), Loading demonstration market.");
				mMarket = new DummyMarket();
			}
            
			// Create host data object.
			mHostData = new HostData(mMarket, /* Max threads */1);

			// Load the market handler.
			mMarketHandler = new HostMarketHandler(mHostData, mMarket, ChartDataRequestApplication.Profile);
			// The handler is attached after the handler is created. Data that arrives before
			// MarketDataLoaded fires is flushed inside that handler; a load that ended before the
			// handler was attached raised its event unheard, so it is flushed here.
			mMarketHandler.MarketDataLoaded += new EventHandler(mMarketHandler_MarketDataLoaded);
			if (!mMarketHandler.DataPending)
				mMarketHandler_MarketDataLoaded(mMarketHandler, EventArgs.Empty);

			// Trigger update to show loading animation.
			DoRefresh(false);
		}

		public void ReloadData()
		{
			// mMarket is set to a placeholder market at construction and in Reset, so in practice
			// this usually reloads that market.
			if (mMarket == null)
			{
				Reset();
			}
			else
			{
				LoadMarket(mMarket);
			}
		}

		public void Reset()
		{
			if (mFlushTimer != null)
			{
				mFlushTimer.Stop();
			}

			if (mMarketHandler != null)
			{
				mMarketHandler.MarketDataLoaded -= new EventHandler(mMarketHandler_MarketDataLoaded);
				mMarketHandler.Dispose();
				mMarketHandler = null;
			}

			mMarket = new DummyMarket();
			mHostData = null;
			mProfileCollection.Clear();
			DoRefresh(false);
		}

		public void SaveChartSettings(XmlNode xmlChartSettings, bool defaultonly)
		{
			try
			{
				// Save main object.
				ConfigUtil.SaveConfigSettings(mChartProperties, xmlChartSettings, defaultonly, true, mConfigContext, true);

				XmlElement parentelem;

				// Save additional objects.

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("Profile");
				ConfigUtil.SaveConfigSettings(mProfileProperties, parentelem, defaultonly, true, mConfigContext, true);
				// A section element is added only when it received child nodes, so sections that
				// saved nothing produce no empty elements.
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("ProfileDisplay");
				ConfigUtil.SaveConfigSettings(mDisplayProperties, parentelem, defaultonly, true, mConfigContext, true);
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("Summary");
				ConfigUtil.SaveConfigSettings(mSummarySettings, parentelem, defaultonly, true, mConfigContext, true);
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("ProfileSummary");
				ConfigUtil.SaveConfigSettings(mProfileSummarySettings, parentelem, defaultonly, true, mConfigContext, true);
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("PriceSummary");
				ConfigUtil.SaveConfigSettings(mPriceSummarySettings, parentelem, defaultonly, true, mConfigContext, true);
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("LetterSummary");
				ConfigUtil.SaveConfigSettings(mLetterSummarySettings, parentelem, defaultonly, true, mConfigContext, true);
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				parentelem = xmlChartSettings.OwnerDocument.CreateElement("TPOSummary");
				ConfigUtil.SaveConfigSettings(mTPOSummarySettings, parentelem, defaultonly, true, mConfigContext, true);
				if (parentelem.ChildNodes.Count > 0)
				{
					xmlChartSettings.AppendChild(parentelem);
				}

				// Save Profiles.
				XmlElement profilesNode = xmlChartSettings.OwnerDocument.CreateElement("Profiles");
				foreach (Profile profile in mProfileCollection)
				{
					ProfileSettings prefs = profile.Settings;
					// Only profiles that differ from the defaults are saved: either their split
					// mode differs from the global setting, or they span more than one session.
					// The same test appears in IsProfileReservable.
					if (prefs.IsSplit != mProfileProperties.SplitLetters || prefs.ProfileSessions.Length > 1)
					{
						XmlElement customProfileNode = xmlChartSettings.OwnerDocument.CreateElement("CustomProfile");
						profilesNode.AppendChild(customProfileNode);

						customProfileNode.SetAttribute("split", XmlUtil.EncodeXmlValue(profile.IsSplit));

						foreach (ProfileSession session in prefs.ProfileSessions)
						{
							XmlElement profileSessionNode = xmlChartSettings.OwnerDocument.CreateElement("ProfileSession");
							customProfileNode.AppendChild(profileSessionNode);

							profileSessionNode.SetAttribute("tradedate", XmlUtil.EncodeXmlValue(session.TradeDate));
							profileSessionNode.SetAttribute("session", XmlUtil.EncodeXmlValue(session.Session));
						}
					}
				}
				if (profilesNode.ChildNodes.Count > 0)
				{
					// The "ver" attribute marks the CustomProfile/ProfileSession format. When
					// loading, a Profiles element without it is read as the older ProfileDate
					// format.
					profilesNode.SetAttribute("ver", "2"); // Mark 2.0 profile version for different serialization.
					xmlChartSettings.AppendChild(profilesNode);
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.SaveChartSetting(), Error: {0}", ex);
			}
		}

		public void SaveUserObjects(XmlNode xmlParentNode)
		{
			// Do nothing  
			Tracing.Trace("ProfileChart.SaveUserObjects(), Not Implemented.");
		}

		public void LoadChartSettings(XmlNode xmlChartSettings)
		{
			// Reserved profiles are cleared before anything else, so a load that fails partway
			// leaves no profiles from a previous configuration.
			mReservedProfiles.Clear();
			try
			{
				// Restore main object.
				RestoreConfigSettings(mChartProperties, xmlChartSettings);

                // Legacy support: Move SessionTimeRange to Sessions
                XmlNode profilenode1 = xmlChartSettings.SelectSingleNode("child::Profile");
                if (profilenode1 != null && profilenode1.NodeType == XmlNodeType.Element)
                {
                    XmlNode node = profilenode1.SelectSingleNode("child::ConfigSettings");
                    // SelectSingleNode returns null when the Profile element has no ConfigSettings
                    // child, and the attribute lookup here does not check for that. Any exception
                    // is caught by the outer handler.
                    if (node.Attributes["SessionTimeRange"] != null)
                    {
                        XmlElement e = node as XmlElement;
                        SessionTimeRange str = XmlUtil.DecodeXmlValue(typeof(SessionTimeRange), node.Attributes["SessionTimeRange"].Value) as SessionTimeRange;
                        if (str != null)
                        {
                            node.Attributes.Remove(node.Attributes["SessionTimeRange"]);
                            e.RemoveAttribute("SessionTimeRange");
                            // Rewrites an old single SessionTimeRange attribute as the Sessions
                            // attribute, so that RestoreConfigSettings can set the Sessions
                            // property.
                            e.SetAttribute("Sessions", XmlUtil.EncodeXmlValue(new MultiSession(new[] {str})));
                        }
                    }
                }

                // Restore ProfileProperties.
                RestoreConfigSettings(mProfileProperties, profilenode1);

				// Restore ProfileDisplay settings.
				XmlNode node2 = xmlChartSettings.SelectSingleNode("child::ProfileDisplay");
				RestoreConfigSettings(mDisplayProperties, node2);

				// Restore Summary setting.
				XmlNode node3 = xmlChartSettings.SelectSingleNode("child::Summary");
				RestoreConfigSettings(mSummarySettings, node3);

				// Restore ProfileSummary setting.
				XmlNode node4 = xmlChartSettings.SelectSingleNode("child::ProfileSummary");
				RestoreConfigSettings(mProfileSummarySettings, node4);

				// Restore PriceSummary setting.
				XmlNode node5 = xmlChartSettings.SelectSingleNode("child::PriceSummary");
				RestoreConfigSettings(mPriceSummarySettings, node5);

				// Restore LetterSummary setting.
				XmlNode node6 = xmlChartSettings.SelectSingleNode("child::LetterSummary");
				RestoreConfigSettings(mLetterSummarySettings, node6);

				// Restore TPOSummary setting.
				XmlNode node7 = xmlChartSettings.SelectSingleNode("child::TPOSummary");
				RestoreConfigSettings(mTPOSummarySettings, node7);

				// Restore Profiles. The old profiles' data is disposed, so it stops taking host trades.
				foreach (Profile old in mProfileCollection.ToArray())
				{
					old.Data?.Dispose();
				}
				mProfileCollection.Clear();
				XmlNode profilesnode = xmlChartSettings.SelectSingleNode("child::Profiles");

				if (profilesnode != null && profilesnode.NodeType == XmlNodeType.Element)
				{
					if (profilesnode.Attributes["ver"] == null)
					{
						// Handle 1.x profile states, by reserving state and then 
						// building profiles later.
						foreach (XmlNode profilenode in profilesnode.SelectNodes("child::ProfileDate"))
						{
							try
							{
								DateTime startdate = (DateTime)XmlUtil.DecodeXmlValue(typeof(DateTime), profilenode.Attributes["sdate"].Value);
								DateTime enddate = (DateTime)XmlUtil.DecodeXmlValue(typeof(DateTime), profilenode.Attributes["edate"].Value);

								bool isSplit = mProfileProperties.SplitLetters;
								if (profilenode.Attributes["split"] != null)
								{
									isSplit = (bool)XmlUtil.DecodeXmlValue(typeof(bool), profilenode.Attributes["split"].Value);
								}

								List<ProfileSession> sessions = new List<ProfileSession>();
								// Walks every calendar day from sdate to edate inclusive and keeps
								// only the days the market reports as trade dates. Each kept day
								// is paired with the first configured session.
								for (DateTime d = startdate; d <= enddate; d = d.AddDays(1))
								{
									if (mMarket == null || mMarket.GetTradeDate(d) == d)
									{
										sessions.Add(new ProfileSession(d, mProfileProperties.Sessions[0]));
									}
								}

								ProfileSettings prefs = new ProfileSettings(sessions.ToArray(), isSplit);
								mReservedProfiles.Add(prefs);
							}
							catch (Exception ex)
							{
								Tracing.ErrorTrace("ProfileChart.LoadChartSettings(), Error restoring saved legacy profile settings: {0}", ex);
							}
						}
					}
					else
					{
						// Handle 2.x profile states, by reserving state and then 
						// building profiles later.
						foreach (XmlNode profilenode in profilesnode.SelectNodes("child::CustomProfile"))
						{
							// Each CustomProfile has its own try block, so one bad entry is logged
							// and skipped without losing the others.
							try
							{
								bool isSplit = mProfileProperties.SplitLetters;
								if (profilenode.Attributes["split"] != null) // Support new split attribute.
								{
									isSplit = (bool)XmlUtil.DecodeXmlValue(typeof(bool), profilenode.Attributes["split"].Value);
								}
								List<ProfileSession> sessions = new List<ProfileSession>();
								foreach (XmlNode sessionnode in profilenode.SelectNodes("child::ProfileSession"))
								{
									DateTime d = (DateTime)XmlUtil.DecodeXmlValue(typeof(DateTime), sessionnode.Attributes["tradedate"].Value);
									SessionTimeRange session = (SessionTimeRange)XmlUtil.DecodeXmlValue(typeof(SessionTimeRange), sessionnode.Attributes["session"].Value);
									sessions.Add(new ProfileSession(d, session));
								}
								ProfileSettings prefs = new ProfileSettings(sessions.ToArray(), isSplit);
								mReservedProfiles.Add(prefs);
							}
							catch (Exception ex)
							{
								Tracing.ErrorTrace("ProfileChart.LoadChartSettings(), Error restoring saved profile settings: {0}", ex);
							}
						}
					}
				}

				// Rebuild the profiles from the restored settings.
				ReBuildProfiles();
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.LoadChartSettings(), Error: {0} \r\nXML: {1}", ex.ToString(), xmlChartSettings.OuterXml);
			}
			// Runs after both success and failure, so listeners always see a change event and the
			// chart always repaints.
			OnChartConfigChanged();
			DoRefresh(false);
		}

		public void LoadUserObjects(XmlNode xmlParentNode)
		{
			// Do nothing  
			Tracing.Trace("ProfileChart.LoadUserObjects(), Not Implemented.");
		}

		#region Helper Routines

		private void RestoreConfigSettings(object chartobject, XmlNode xmlNode)
		{
			// Null will be passed by those callers who don't bother doing a null
			// check on the input xmlNode. It's acceptable for xmlNode to be null,
			// the existing values are then left alone.
			if (xmlNode == null || xmlNode.NodeType != XmlNodeType.Element)
			{
				return;
			}

			// Restore settings from the main config block.
			XmlNode configNode = xmlNode.SelectSingleNode("child::ConfigSettings");

			// Suppress some events during this process.
			IUpdateable iobj = chartobject as IUpdateable;
			if (iobj != null)
			{
				// Events are suppressed while several properties are set. EndUpdate in the finally
				// block guarantees the suppression is always lifted, even on error.
				iobj.BeginUpdate();
			}
			try
			{
				if (configNode != null)
				{
					for (int i = 0; i < configNode.Attributes.Count; i++)
					{
						XmlAttribute att = configNode.Attributes[i];

						// Get a PropertyInfo object for the setting name.
						PropertyInfo pi = chartobject.GetType().GetProperty(att.Name);

						if (pi != null)
						{
							// If the property exists, check to see if it's restorable.
							object[] attributes = pi.GetCustomAttributes(typeof(PropertyConfigAttribute), true);
							if (attributes.Length > 0)
							{
								PropertyConfigAttribute pca = attributes[0] as PropertyConfigAttribute;
								// Only properties marked Restorable are set. Any other attribute
								// in the XML is ignored.
								if (pca != null && pca.Restorable)
								{
									// Update the default now.
									object value = XmlUtil.DecodeXmlValue(pi.PropertyType, att.Value);
									// A value that decodes to null is skipped, so the property
									// keeps its current value.
									if (value != null)
									{
										pi.SetValue(chartobject, value, null);
									}
								}
							}
						}
					}
				}

				foreach (XmlNode subnode in xmlNode.SelectNodes("child::PropertySettings"))
				{
					PropertyInfo pi = chartobject.GetType().GetProperty(subnode.Attributes["propertyname"].Value);
					if (pi != null)
					{
						object subobject = pi.GetValue(chartobject, null);
						if (subobject != null)
						{
							// Recurses into nested setting objects. A property that is currently
							// null is not created, so its saved settings are skipped.
							RestoreConfigSettings(subobject, subnode);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.RestoreConfigSettings(), Error restoring object settings: {0}", ex);
			}
			finally
			{
				if ( iobj != null )
					iobj.EndUpdate();
			}
		}

		#endregion


		public void SetDisplayTheme(string theme, ThemeUpdateType updateType)
		{
			switch (updateType)
			{
				case ThemeUpdateType.IfThemeChanged:
					if (mChartProperties.DisplayTheme != theme)
					{
						mChartProperties.DisplayTheme = theme;
						ResetThemeDefaults();
					}
					break;
				case ThemeUpdateType.Force:
					mChartProperties.DisplayTheme = theme;
					ResetThemeDefaults();
					break;
			}
		}

        private void ResetThemeDefaults()
        {
            // PriceSummarySettings is not in the list below, so its values are not reset when the
            // theme changes.
            DisplayThemeDefaultValueFilter filter = new DisplayThemeDefaultValueFilter(mChartProperties.DisplayTheme);
            ConfigUtil.ResetConfigDefaults(mChartProperties, filter);
            ConfigUtil.ResetConfigDefaults(mProfileProperties, filter);
            ConfigUtil.ResetConfigDefaults(mDisplayProperties, filter);
            ConfigUtil.ResetConfigDefaults(mSummarySettings, filter);
            ConfigUtil.ResetConfigDefaults(mProfileSummarySettings, filter);
            ConfigUtil.ResetConfigDefaults(mLetterSummarySettings, filter);
            ConfigUtil.ResetConfigDefaults(mTPOSummarySettings, filter);
        }

		public void ToggleSplit()
		{
			mProfileProperties.SplitLetters = !mProfileProperties.SplitLetters;

			// Update the live buildup profiles.
			foreach (Profile p in mProfileCollection)
			{
				// Forces every profile, including merged or custom ones, to the new global split
				// mode.
				p.IsSplit = mProfileProperties.SplitLetters;
			}

			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool Split
        {
            get { return mProfileProperties.SplitLetters; }
            set
            {
                mProfileProperties.SplitLetters = value;

                // Update the live buildup profiles.
                foreach (Profile p in mProfileCollection)
                {
                    p.IsSplit = mProfileProperties.SplitLetters;
                }

                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		private void ToggleSingleProfileMode()
		{
			mChartProperties.SingleProfileView = !mChartProperties.SingleProfileView;
			ResetScales();
			OnChartConfigChanged();
			DoRefresh(false);
		} 

        [Browsable(false)]
        public bool SingleProfileMode
        {
            get { return mChartProperties.SingleProfileView; }
            set
            {
                mChartProperties.SingleProfileView = value;
                ResetScales();
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		public void ToggleVolume()
		{
			mDisplayProperties.ShowPriceVolumes = !mDisplayProperties.ShowPriceVolumes;
			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool ShowPriceVolumeBars
        {
            get { return mDisplayProperties.ShowPriceVolumes; }
            set
            {
                mDisplayProperties.ShowPriceVolumes = value;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

        [Browsable(false)]
        public bool UseBlockLetters
        {
            get { return mProfileProperties.SymbolStyle == TPOSymbolStyle.BlockedLetters; }
            set
            {
                mProfileProperties.SymbolStyle = value ? TPOSymbolStyle.BlockedLetters : TPOSymbolStyle.Letters;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		public void ToggleIB()
		{
			mDisplayProperties.ShowIB = !mDisplayProperties.ShowIB;
			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool ShowIB
        {
            get { return mDisplayProperties.ShowIB; }
            set
            {
                mDisplayProperties.ShowIB = value;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }
		public void ToggleOR()
		{
			mDisplayProperties.ShowOR = !mDisplayProperties.ShowOR;
			OnChartConfigChanged();
			DoRefresh(false);
		}


        [Browsable(false)]
        public bool ShowOR
        {
            get { return mDisplayProperties.ShowOR; }
            set
            {
                mDisplayProperties.ShowOR = value;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		public void ToggleVA()
		{
			mDisplayProperties.ShowVA = !mDisplayProperties.ShowVA;
			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool ShowVA
        {
            get { return mDisplayProperties.ShowVA; }
            set
            {
                mDisplayProperties.ShowVA = value;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		public void ToggleVAvo()
		{
			mDisplayProperties.ShowVAvo = !mDisplayProperties.ShowVAvo;
			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool ShowVAvo
        {
            get { return mDisplayProperties.ShowVAvo; }
            set
            {
                mDisplayProperties.ShowVAvo = value;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		private void ToggleAutoScrollPriceScale()
		{
			mChartProperties.AutoScrollPriceScale = !mChartProperties.AutoScrollPriceScale;
			ResetScales();
			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool AutoScrollPriceScale
        {
            get { return mChartProperties.AutoScrollPriceScale; }
            set
            {
                mChartProperties.AutoScrollPriceScale = value;
                ResetScales();
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		public void ToggleInfo()
		{
			mChartProperties.ShowProfileSummaries = !mChartProperties.ShowProfileSummaries;
			OnChartConfigChanged();
			DoRefresh(false);
		}

        [Browsable(false)]
        public bool ShowInfo
        {
            get { return mChartProperties.ShowProfileSummaries; }
            set
            {
                mChartProperties.ShowProfileSummaries = value;
                OnChartConfigChanged();
                DoRefresh(false);
            }
        }

		public void ScalePricesIn()
		{
			// Increasing SymbolPriceRange makes each symbol row cover more price ticks (see
			// PriceInterval). No repaint is requested here.
			mProfileProperties.SymbolPriceRange++;
			OnChartConfigChanged();
		}

		public void ScalePricesOut()
		{
			mProfileProperties.SymbolPriceRange--;
			OnChartConfigChanged();
		}

		public void ProcessKeyDown(KeyEventArgs e)
		{
			OnKeyDown(e);
		}

		public void ProcessKeyUp(KeyEventArgs e)
		{
			OnKeyUp(e);
		}

		internal double PriceInterval
		{
			get
			{
				if (mMarket != null)
					return mMarket.MinPriceIncrement.ToDouble() * mProfileProperties.SymbolPriceRange;
				else
					return mProfileProperties.SymbolPriceRange;
			}
		}

		internal string GetFormattedPrice(Price price)
		{
			if (mMarket != null)
				return Price.ToDisplay(mMarket, price.RoundToNearest(mMarket));
			else
				return String.Format("[{0}]", price);
		}

		internal TreeSet ProfileCollection
		{
			get { return mProfileCollection; }
		}

		internal PriceScale PriceScale
		{
			get { return mPriceScale; }
		}

		internal ZoomController GetScaleZoomController()
        {
            if (mProfileProperties.SymbolStyle == TPOSymbolStyle.Letters ||
                mProfileProperties.SymbolStyle == TPOSymbolStyle.BlockedLetters)
            {
                // Zoom is offered only for letter styles, because they scale with the font size.
                // Other symbol styles get no controller.
                return new ZoomController(32, 2, .05f, true, 10, mDisplayProperties.FontSize, UpdateFontZoom);
            }
            return null;
        }

		/// <summary>
		/// Updates the font zoom value.
		/// </summary>
		/// <param name="newsz">The new font size.</param>
		internal void UpdateFontZoom(float newsz)
		{
			mDisplayProperties.FontSize = newsz;
			OnChartConfigChanged();
		}

        void Scale_ScaleScrolled(object sender, EventArgs e)
        {
            // Load new trade dates when the time scale is showing the
            // last profile.
            if (!mChartProperties.SingleProfileView && mMarketHandler != null &&
                mTimeScale.ScrollOffset + mLayout.PlotAreaRect.Width > mProfileCollection.Height)
            {
                mMarketHandler.LoadNextTradeDate();
            }
        }

		internal void ResetPaintBuffers()
		{
			// Invalidate the graphics backbuffer and regenerate it next update.
			// This prevents solid-color profile symbols from sticking.
			mBackBufferCurrent = false;
			RefreshLayout();
		}

		/// <summary>
		/// Much like Invalidate() this function updates the chart.
		/// </summary>
		/// <param name="preserverbuffer">False to do a buffer recompute.</param>
		internal void DoRefresh(bool preserverbuffer)
		{
			// Layout and painting touch WinForms objects, so a call from any other thread is
			// rejected outright rather than marshalled.
			if (InvokeRequired)
			{
				// This event can only come in on the GUI thread.
				throw new ApplicationException("**** CHART REFRESH NOT ON GUI THREAD. ****");
			}

			if (!preserverbuffer)
			{
				mBackBufferCurrent = false;
				RefreshLayout();
			}

			// Inside a BeginUpdate block the layout is still recomputed, but the repaint is
			// deferred.
			if (mBeginUpdateCounter != 0)
			{
				return;
			}
			else
			{
				base.Refresh();
			}
		}

		private Profile GetProfileAtPosition(Point pt)
		{
			Profile ret = null;
			// Check profile regions
			foreach (IObjectRegion region in mProfileRegions)
			{
				if (region.HitTest(pt.X, pt.Y))
				{
					ret = region.Item as Profile;
					break;
				}
			}
			return ret;
		}

		private void SetMouseCursor()
		{
			Point pt = Cursor.Position;
			pt = PointToClient(pt);
			SetMouseCursor(pt);
		}

		private void SetMouseCursor(Point pt)
		{
			if (pt.IsEmpty)
			{
				// Nothing to process.
				ChangeCursor(null);
			}
			else if (mLayout.PriceScale1Rect.Contains(Point.Round(pt)) || mLayout.PriceScale2Rect.Contains(Point.Round(pt)))
			{
				if (mMouseMode == MouseMode.ScalingChart)
				{
					ChangeCursor(ChartCursors.VScaleAdj);
				}
				else
				{
					ChangeCursor(Cursors.NoMoveVert);
				}
			}
			else if (mLayout.TimeScaleRect.Contains(Point.Round(pt)))
			{
				if (mMouseMode == MouseMode.ScalingChart)
				{
					ChangeCursor(ChartCursors.HScaleAdj);
				}
				else if (!mChartProperties.SingleProfileView)
				{
					ChangeCursor(Cursors.NoMoveHoriz);
				}
			}
			else
			{
				if (mMouseMode == MouseMode.DraggingChart)
				{
					ChangeCursor(ChartCursors.HandClosed);
				}
				else
				{
					ChangeCursor(null);
				}
			}
		}

		private void ChangeCursor(Cursor cur)
		{
			// Globaly change or zero out the current cursor.
			if (cur == null)
			{
				Cursor = Cursors.Default;
			}
			else if (Cursor != cur)
			{
				Cursor = cur;
			}
		}

		private void RefreshLayout()
		{
			// Compute the layout.

			using (DisposableCollection disposables = new DisposableCollection())
			{
				Graphics g = CreateGraphics();
				disposables.Add(g);

				Font fnt = DisplayProperties.GetTPOFont();
				disposables.Add(fnt);
				// The font is added to disposables before the null check. If GetTPOFont returns
				// null, the control's own Font is used and is not disposed.
				if (fnt == null)
				{
					fnt = this.Font;
				}

				// A square cell one pixel taller than the font. For example, a 14-pixel font
				// height gives a 15x15 symbol cell.
				SizeF profileSymbolSize = new SizeF(fnt.Height + 1, fnt.Height + 1);

				mPriceScale.UpdateLayout(profileSymbolSize, g);

				// Profiles contained in the collection will be keyed 
				// based on the layout computation. Simply re-activiting the Profile
				// will position the object correctly.

				// One pass to remove all the profiles, and
				// another to re-add them with a new key. This prevents a possible
				// duplicate key detection.
				ArrayList tmp = new ArrayList();
				foreach (Profile p in mProfileCollection)
				{
					tmp.Add(p);
				}
				// Remove, update, then add back: the key changes with the layout, and removing
				// first stops the binary search from hitting a stale position.
				foreach (Profile p in tmp)
				{
					mProfileCollection.Remove(p);
					p.UpdateLayout(profileSymbolSize);
					mProfileCollection.AddItem(p);
				}

				#region Major Layout Regions

				RectangleF profilePlotRect = Rectangle.Empty;
				RectangleF timeScaleRect = Rectangle.Empty;
				RectangleF leftPriceScaleRect = Rectangle.Empty;
				RectangleF rightPriceScaleRect = Rectangle.Empty;
				RectangleF timelineRect = Rectangle.Empty;

				float pscaleWidth = mPriceScale.Width;
				float timelineHeight = 8;
				float plotScaleSpace = 1;
				float px = ClientRectangle.X + plotScaleSpace;
				// Leaves an 8-pixel band above the plot as well as the 1-pixel margin.
				float py = ClientRectangle.Y + plotScaleSpace + timelineHeight;
				float pw = ClientRectangle.Width - 2 * plotScaleSpace;
				float ph = ClientRectangle.Height - 2 * plotScaleSpace - timelineHeight;

				// Compute the timeline rectangle which runs along the bottom;
				// contains the date of the profile.
				if (mChartProperties.TimelineVisible)
				{
					timelineRect = new RectangleF(px, py + ph - mTimeline.Height, pw, mTimeline.Height);
				}
				else
				{
					timelineRect = new RectangleF(px, py + ph, pw, 0);
				}

				float timeScaleHeight = mTimeScale.Height;
				if (!mChartProperties.TimeScaleVisible)
					timeScaleHeight = 0;

				if (mChartProperties.PriceScalePosition == ValueScalePosition.Left)
				{
					// The price scale stops above the timeline and the time scale, so the plot,
					// the scale and the time axis all share one bottom edge.
					leftPriceScaleRect = new RectangleF(px, py, mPriceScale.Width, ph - timelineRect.Height - timeScaleHeight);
					rightPriceScaleRect = new RectangleF(px + pw, py, 0, ph - timelineRect.Height - timeScaleHeight);
				}
				else if (mChartProperties.PriceScalePosition == ValueScalePosition.Right)
				{
					leftPriceScaleRect = new RectangleF(px, py, 0, ph - timelineRect.Height - timeScaleHeight);
					rightPriceScaleRect = new RectangleF(px + pw - mPriceScale.Width, py, mPriceScale.Width, ph - timelineRect.Height - timeScaleHeight);
				}
				else if (mChartProperties.PriceScalePosition == ValueScalePosition.Both)
				{
					leftPriceScaleRect = new RectangleF(px, py, mPriceScale.Width, ph - timelineRect.Height - timeScaleHeight);
					rightPriceScaleRect = new RectangleF(px + pw - mPriceScale.Width, py, mPriceScale.Width, ph - timelineRect.Height - timeScaleHeight);
				}
				else
				{
					// None visible (shouldn't really happen here)
					leftPriceScaleRect = new RectangleF(px, py, 0, ph - timelineRect.Height - timeScaleHeight);
					rightPriceScaleRect = new RectangleF(px + pw, py, 0, ph - timelineRect.Height - timeScaleHeight);
				}

				profilePlotRect = new RectangleF(
					leftPriceScaleRect.Right,
					py,
					pw - leftPriceScaleRect.Width - rightPriceScaleRect.Width,
					leftPriceScaleRect.Height);
				if (mChartProperties.TimeScaleVisible)
				{
					timeScaleRect = new RectangleF(
						leftPriceScaleRect.Right,
						timelineRect.Y - timeScaleHeight,
						profilePlotRect.Width,
						timeScaleHeight);
				}
				else
				{
					timeScaleRect = new RectangleF(leftPriceScaleRect.Right, timelineRect.Y - timeScaleHeight, profilePlotRect.Width, timeScaleHeight);
				}
				#endregion // Major Layout Regions

				mLayout = new ChartLayout(leftPriceScaleRect, rightPriceScaleRect, timeScaleRect, timelineRect, profilePlotRect);

				// The price scale's plot range is taken from the left rectangle. In every branch
				// it has the same top and bottom as the right one.
				mPriceScale.PlotRange = new Range<float>(leftPriceScaleRect.Top, leftPriceScaleRect.Bottom);
				mTimeScale.PlotRange = new Range<float>(timeScaleRect.Left, timeScaleRect.Right);
			}
		}

		/// <summary>
		/// Resets the time scale scroll position and centers the price scale
		/// on the last trade price of the last profile that has data.
		/// </summary>
		private void ResetScales()
		{
			mTimeScale.ResetScrollPosition();

            // Move price scale to last available trade price.
			Profile lastprof = mProfileCollection.GetLastItem() as Profile;
            // Walks back from the newest profile to the first one with data. If none has data, the
            // price scale is not moved.
            while (lastprof != null)
            {
                if (lastprof != null && lastprof.Data != null && lastprof.Data.Count > 0)
                {
                    mPriceScale.CenterOn(lastprof.LastTradePrice);
                    break;
                }
                else
                {
                    lastprof = mProfileCollection.GetPreviousDisplayItem(lastprof) as Profile;
                }
            } 
		}

		private void ReBuildProfiles()
		{
			if (mHostData == null)
			{
				return;
			}

			bool firsttime = mProfileCollection.Count == 0;

			Stopwatch sw = new Stopwatch();
			sw.Start();

			int profileCount = 0;

			// Retrieve calendar data loaded from the host.
			DateRange range = mHostData.TradeDatesLoaded;

			// Build trade date collection to process
			DateTime d = range.EndDate;
			// Cleared before the loop. From here until the profiles are added back, the collection
			// is empty. The old profiles' data is disposed first, so it stops taking host trades.
			foreach (Profile old in mProfileCollection.ToArray())
			{
				old.Data?.Dispose();
			}
			mProfileCollection.Clear();

			// Get current date stamps
			DateTime currentTradeDate = mMarket.GetCurrentTradeDate();

			// Create profiles based on settings and props.
			List<ProfileSettings> profileSettingsList = new List<ProfileSettings>();
			while (d >= range.StartDate)
			{
				if (mMarket.GetTradeDate(d) == d)
				{
					foreach (SessionTimeRange session in mProfileProperties.Sessions)
					{
						// Skips sessions after the current trade date, and sessions of the current
						// date that have not started. An overnight session starts on the day
						// before its trade date.
						if (d > currentTradeDate ||
							(d == currentTradeDate && HighResolutionDateTime.Now < (session.IsOvernight ? session.StartTime.ToDateTime(currentTradeDate).AddDays(-1) : session.StartTime.ToDateTime(currentTradeDate))))
						{
							// Don't construct this profile, because it 
							// is in the future or its session has not started yet.
							// This can happen when profile time crosses a day
							// boundary and the current trade date's profile
							// should not be constructed yet.
							// _CM-2337_
							continue;
						}

						// Build settings for the profile.
						ProfileSession profsess = new ProfileSession(d, session);
						ProfileSettings profSettings = new ProfileSettings(profsess, mProfileProperties.SplitLetters);
						
						profileSettingsList.Add(profSettings);
					}
				}
				d = d.AddDays(-1);
			}

			// Foreach reserved profile, overwrite the corresponding session.
			foreach (ProfileSettings set in mReservedProfiles)
			{
				// Collect items to remove from list
				List<ProfileSettings> toRemove = new List<ProfileSettings>();
				foreach (ProfileSession ps in set.ProfileSessions)
				{
					foreach (ProfileSettings profset in profileSettingsList)
					{
						// Only a default profile's first session is compared, because default
						// profiles have exactly one session each.
						if (profset.ProfileSessions[0].Equals(ps))
						{
							toRemove.Add(profset);
						}
					}
				}
				foreach (ProfileSettings remove in toRemove)
				{
					profileSettingsList.Remove(remove);
				}
				// Add the custom profile.
				profileSettingsList.Add(set);
			}

			// Now create profiles between the dates and ranges.
			TPOInterval interval = new TPOInterval(mProfileProperties.MinutesPerSymbol);
			foreach (ProfileSettings settings in profileSettingsList)
			{
				Profile profile = new Profile(this, interval, settings);
				mProfileCollection.AddItem(profile);
				++profileCount;
			}

			// Update the profiles one time so they receive runtime data.
			foreach (Profile p in mProfileCollection.ToArray())
			{
				// Remove from collection, to prevent erroneous binary search results.
				mProfileCollection.Remove(p);
				p.Update();
				p.UpdateLayout();
				mProfileCollection.AddItem(p);
			}

			sw.Stop();
			Tracing.Trace("ProfileChart.ReBuildProfiles(), {0} Profiles created in {1:N0}ms. ({2}ms/profile)",
				profileCount, sw.ElapsedMilliseconds, profileCount == 0 ? 0 : sw.ElapsedMilliseconds / profileCount);

			if (firsttime)
			{
				// Only setup scales on a complete reset.
				ResetScales();
			}

			DoRefresh(false);
            
            // Load new trade dates when the time scale is showing the
            // last profile.
            if (!mChartProperties.SingleProfileView &&
                mTimeScale.ScrollOffset + mLayout.PlotAreaRect.Width > mProfileCollection.Height)
            {
                // Unlike Scale_ScaleScrolled, this does not check mMarketHandler for null.
                mMarketHandler.LoadNextTradeDate();
            }
		}

		private void BuildProfiles(DateRange updatedtradedates)
		{
			bool firsttime = mProfileCollection.Count == 0;

			Stopwatch sw = new Stopwatch();
			sw.Start();

			int profileCount = 0;

			// Retrieve calendar data loaded from the host.
			DateRange range = mHostData.TradeDatesLoaded;

			// Build trade date collection to process
			DateTime d = range.EndDate;

			// Get current trade date
			DateTime currentTradeDate = mMarket.GetCurrentTradeDate();

			// Construct these profiles only if they don't exist.
			TPOInterval interval = new TPOInterval(mProfileProperties.MinutesPerSymbol);
			List<Profile> profilesToUpdate = new List<Profile>();
			while (d >= range.StartDate)
			{
				if (mMarket.GetTradeDate(d) == d)
				{
					foreach (SessionTimeRange session in mProfileProperties.Sessions)
					{
						bool isnew = true;

						// Unlike ReBuildProfiles, this only skips future dates. A current-date
						// session that has not started is still built.
						if (d > currentTradeDate)
						{
							// Don't construct this profile, because it 
							// is in the future.
							// This can happen when profile time crosses a day
							// boundary and the current trade date's profile
							// should not be constructed yet.
							// _CM-2337_
							continue;
						}

						ProfileSession profsess = new ProfileSession(d, session);
						foreach (Profile existingprofile in mProfileCollection)
						{
							// If any existing profile, including a merged one, already covers this
							// session, that profile is refreshed instead of building a duplicate.
							if (ProfileSession.ProfileSessionsContains(existingprofile.Settings.ProfileSessions, profsess))
							{
								// One of the profiles that was updated is present
								// in this profile.
								profilesToUpdate.Add(existingprofile);
								isnew = false;
								break;
							}
						}
						if (isnew)
						{
							// Build settings for the profile.
							ProfileSettings profSettings = new ProfileSettings(profsess, mProfileProperties.SplitLetters);
							foreach (ProfileSettings reservedsettings in mReservedProfiles)
							{
								// The last reserved entry that matches wins. A reserved set that
								// covers several sessions may be used more than once in this loop.
								if (ProfileSession.ProfileSessionsContains(reservedsettings.ProfileSessions, profsess))
								{
									// Will use custom profile.
									profSettings = reservedsettings;
								}
							}

							Profile profile = new Profile(this, interval, profSettings);
							mProfileCollection.AddItem(profile);
							profilesToUpdate.Add(profile);

							++profileCount;
						}
					}
				}

				d = d.AddDays(-1);
			}

			// Update the affected profiles.
			foreach (Profile p in profilesToUpdate)
			{
				// Remove from collection, to prevent erroneous binary search results.
				mProfileCollection.Remove(p);
				p.Update();
				p.UpdateLayout();
				mProfileCollection.AddItem(p);
			}

			sw.Stop();
			Tracing.Trace("ProfileChart.BuildProfiles(), {0} Profiles created in {1:N0}ms. ({2}ms/profile)",
				profileCount, sw.ElapsedMilliseconds, profileCount == 0 ? 0 : sw.ElapsedMilliseconds / profileCount);

			if (firsttime)
			{
				// Only setup scales on a complete reset.
				ResetScales();
			}

			DoRefresh(false);

            // Load new trade dates when the time scale is showing the
            // last profile.
            if (!mChartProperties.SingleProfileView && 
                mTimeScale.ScrollOffset + mLayout.PlotAreaRect.Width > mProfileCollection.Height)
            {
                mMarketHandler.LoadNextTradeDate();
            }
		}



		/// <summary>
		/// Must use the same tests as the save filter in SaveChartSettings, so that the profiles
		/// offered for un-merge are the ones that get persisted.
		/// </summary>
		private bool IsProfileReservable(ProfileSettings pset)
		{
			// Reservable if:
			// profile split mode differs from the global split setting.
			// profile spans more than a single session.
			if (pset.IsSplit != mProfileProperties.SplitLetters)
			{
				return true;
			}
			else if (pset.ProfileSessions.Length > 1)
			{
				return true;
			}
			return false;
		}

		#region IConfigHost Members

		IEnumerable<ConfigParameter> IConfigHost.GetConfigurationParameters()
		{
			// Build out the parameter list by iterating through all available config 
			// objects.
            List<ConfigParameter> configItems = new List<ConfigParameter>();
			// The group ids follow the order of the calls: 0 for chart properties through 7 for
			// TPO summary settings.
			int groupId = 0;
            configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mChartProperties, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mProfileProperties, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mDisplayProperties, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mSummarySettings, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mProfileSummarySettings, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mPriceSummarySettings, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mLetterSummarySettings, groupId++, false, mConfigContext));
			configItems.AddRange(ConfigUtil.GetObjectConfigParameters(this, mTPOSummarySettings, groupId++, false, mConfigContext));

			// Lets the host append its own parameters to the same list before it is returned.
			if (mGetAdditionalConfigParameters != null)
				mGetAdditionalConfigParameters(configItems);

			return configItems;
		}

        ConfigContext IConfigHost.ConfigContext { get { return mConfigContext; } }

		public void GetAdditionalConfigurationParameters(Action<List<ConfigParameter>> getparams)
		{
			mGetAdditionalConfigParameters = getparams;
		}
		void IConfigHost.RaiseConfigChanged()
		{
			OnChartConfigChanged();
		}

		void IConfigHost.PostConfig(PostConfigArgs e)
		{
			DoRefresh(false);
		}

		#endregion // IConfigHost Members

		#region Events

		public event ChartStateChangedEventHandler ChartStateChanged;
		public event EventHandler SetDefaultWindow;
		public event EventHandler SaveCopy;
		public event ConfigurationRequestEventHandler ConfigurationRequest;
		public event EventHandler<ConfigChangedEventArgs> ConfigurationChanged;

		internal void OnChartStateChanged(ChartStateChangedEventArgs e)
		{
			// An exception thrown by a subscriber is logged and swallowed, so a faulty listener
			// cannot break the chart.
			if (ChartStateChanged != null)
			{
				try
				{
					ChartStateChanged(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ProfileChart.OnChartStateChanged(), Client generated unhandled exception while handling ChartStateChanged event. {0}", ex.ToString());
				}
			}
		}
		internal void OnChartConfigChanged()
		{
			if (ConfigurationChanged != null)
			{
				try
				{
					ConfigurationChanged(this, ConfigChangedEventArgs.Empty);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ProfileChart.OnChartConfigChanged(), Client generated unhandled exception while handling SetDefaultWindow event. {0}", ex.ToString());
				}
			}
		}
		internal void OnSetDefaultWindow()
		{
			if (SetDefaultWindow != null)
			{
				try
				{
					SetDefaultWindow(this, new EventArgs());
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ProfileChart.OnSetDefaultWindow(), Client generated unhandled exception while handling SetDefaultWindow event. {0}", ex.ToString());
				}
			}
		}
		internal void OnSaveCopy()
		{
			if (SaveCopy != null)
			{
				try
				{
					SaveCopy(this, new EventArgs());
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ProfileChart.OnSaveCopy(), Client generated unhandled exception while handling SaveCopy event. {0}", ex.ToString());
				}
			}
		}
		protected void OnConfigurationRequest(ConfigurationRequestEventArgs e)
		{
			if (this.ConfigurationRequest != null)
			{
				try
				{
					this.ConfigurationRequest(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("ProfileChart.OnConfigurationRequest(), ConfigurationRequest handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		#endregion // Events

		#region Database Events

		private void mProfileProperties_SessionTimeRangeChanged(object sender, EventArgs e)
		{
			// Changing the session time range requires a full reload.
			if (mChartState == ChartState.DisplayingData || mChartState == ChartState.LoadingData)
			{
				LoadMarket(mMarket);
			}
		}

		void mProfileProperties_TPOIntervalChanged(object sender, EventArgs e)
		{
			ReBuildProfiles();
		}

		void mProfileProperties_ComputationPropertyChanged(object sender, EventArgs e)
		{
			// Recompute the profiles based on the changed settings.
			// All these properties only affect computations, not the
			// underlying data.
			foreach (Profile p in mProfileCollection)
			{
				p.Recompute();
			}

			DoRefresh(false);
		}

		#endregion // Database Events

        #region Private Routines

        void mFlushTimer_Tick(object sender, EventArgs e)
        {
            // Flushes only when the host reports pending updates, so idle ticks do no work.
            if (mMarketHandler != null && mHostData != null && mHostData.NeedsFlush)
            {
                if (mFlushTimer != null)
                {
                    OnUpdateTimer();
                }
            }
        }
        
        private void OnUpdateTimer()
        {
            try
            {
                DateRange updateddates = DateRange.Empty;
                bool profileUpdated = false;
                // Locks the control itself around FlushUpdates. Other code that locks on this
                // control instance will contend with this lock.
                lock (this)
                {
                    if (mHostData != null)
                    {
                        profileUpdated = mHostData.FlushUpdates(ref updateddates);
                    }
                }

                bool noRefresh = false;
                if (profileUpdated)
                {
                    // Active refresh if the current profile changed.
                    DateTime currentDate = mMarket.GetCurrentTradeDate();
                    Profile currprofile = mProfileCollection.GetLastItem() as Profile;
                    // When the newest profile contains the current trade date, only that profile
                    // is updated, which avoids a full rebuild on every tick.
                    if (currprofile != null && currprofile.DateRange.Contains(currentDate))
                    {
                        // Special case to build only the last current profile.

                        mProfileCollection.Remove(currprofile);
                        currprofile.Update();
                        currprofile.UpdateLayout();
                        mProfileCollection.AddItem(currprofile);

                        // Also update the chart position in case that is set.
                        if (mChartProperties.AutoScrollPriceScale && mTimeScale.IsProfileVisble(currprofile) &&
                            !(mMouseTarget is MouseEventProxy))
                        {
                            mPriceScale.MakePriceVisible(currprofile.LastTradePrice);
                        }
                    }
                    else
                    {
                        BuildProfiles(DateRange.Empty);
                        // BuildProfiles already refreshed the chart, so the date-range rebuild
                        // below is skipped.
                        noRefresh = true;
                    }
                }

                // Only build profiles when the entire date range changed (noRefresh==false)
                if (!updateddates.IsEmpty && !noRefresh)
                {
                    BuildProfiles(updateddates);
                }

                // Simply refresh the image if anything was updated; if 
                // another refresh occurred, this is harmless
                if (profileUpdated || !updateddates.IsEmpty)
                {
                    DoRefresh(false);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ProfileChart.OnUpdateTimer(), Error updating profile: {0}", ex);
            }
        }


		void mAnimationTimer_Tick(object sender, EventArgs e)
		{
			DoRefresh(false);
		}

		#endregion // Private Routines


		#region MarketHandler Events

		void mMarketHandler_MarketDataLoaded(object sender, EventArgs e)
		{
			if (this.InvokeRequired)
			{
				// Data loading can be raised on a worker thread, so the handler re-posts itself to
				// the UI thread before touching the collection.
				this.BeginInvoke(new EventHandler(mMarketHandler_MarketDataLoaded), new object[] { sender, e });
				return;
			}

			// Update profile data.
			DateRange updateddates = DateRange.Empty;
			
			// Process the update immediately.
			bool profileUpdated = mHostData != null ? mHostData.FlushUpdates(ref updateddates) : false;
            bool noRefresh = false;

			if (profileUpdated)
			{
				// Active refresh if the current profile changed.
				DateTime currentDate = mMarket.GetCurrentTradeDate();
				Profile currprofile = mProfileCollection.GetLastItem() as Profile;
				if (currprofile != null && currprofile.DateRange.Contains(currentDate))
				{
					// Special case to build only the current profile (the last in the list).

					mProfileCollection.Remove(currprofile);
					currprofile.Update();
					currprofile.UpdateLayout();
					mProfileCollection.AddItem(currprofile);

					// Also update the chart position in case that is set.
					if (mChartProperties.AutoScrollPriceScale && mTimeScale.IsProfileVisble(currprofile) &&
						!(mMouseTarget is MouseEventProxy) )
					{
						mPriceScale.MakePriceVisible(currprofile.LastTradePrice);
					}
				}
				else
				{
					BuildProfiles(DateRange.Empty);
                    noRefresh = true;
				}
			}

            // Only build profiles when the entire date range changed (noRefresh = false).
			if (!updateddates.IsEmpty && !noRefresh)
			{
				BuildProfiles(updateddates);
			}

			// The first data event ends the loading state and starts the flush timer. Later
			// updates arrive through mFlushTimer_Tick.
			mAnimationTimer.Stop();		// Shut off animation on first display update.
			mChartState = ChartState.DisplayingData;
			OnChartStateChanged(new ChartStateChangedEventArgs(mChartState));
			DoRefresh(false);

			if (mFlushTimer != null)
			{
				if (!mFlushTimer.Enabled)
				{
					mFlushTimer.Start();
				}
			}
		}

		#endregion // MarketHandler Events

		#region Context Menu

		/// <summary>
		/// Builds up the context menu right before it's shown.
		/// </summary>
		void ContextMenuStrip_Opening(object sender, EventArgs e)
		{
			try
			{
				// The items are copied before Clear, so that each old item can be disposed after
				// it leaves the collection.
				ArrayList tmp = new ArrayList(ContextMenuStrip.Items);
				ContextMenuStrip.Items.Clear();
				// The loop casts every item to ToolStripMenuItem. An item of any other type
				// throws, and the catch below logs it.
				foreach (ToolStripMenuItem item in tmp)
				{
					item.Dispose();
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.ContextMenu_Popup(), {0}", ex.ToString());
			}

			// Configure menu.
			ToolStripMenuItem configMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Properties") + "...", null, new EventHandler(ProperiesMenuItem_Click));
			configMenu.Tag = new IConfigurable[] { mChartProperties };
			ContextMenuStrip.Items.Add(configMenu);

			ContextMenuStrip.Items.Add(new ToolStripMenuItem("-"));


			// Get profile reference.
			Point pt = this.PointToClient(Cursor.Position);
			Profile profile = GetProfileAtPosition(pt);

			// Split profile area menu, if not already split.
			if (profile != null && !profile.IsSplit)
			{
				ToolStripMenuItem splitMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Split Letters into Columns"), null, new EventHandler(SplitMenuItem_Click));
				splitMenu.Tag = profile;
				ContextMenuStrip.Items.Add(splitMenu);
			}
			// Un-Split profile area menu, if not already Unsplit.
			else if (profile != null && profile.IsSplit)
			{
				ToolStripMenuItem unsplitMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Un-Split Profile Letters"), null, new EventHandler(UnSplitMenuItem_Click));
				unsplitMenu.Tag = profile;
				ContextMenuStrip.Items.Add(unsplitMenu);
			}
			// Global split all
			ToolStripMenuItem splitallMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Split All Profiles"), null, new EventHandler(SplitAllMenuItem_Click));
			ContextMenuStrip.Items.Add(splitallMenu);

			// Global unsplit all
			ToolStripMenuItem unsplitallMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Un-Split All Profiles"), null, new EventHandler(UnSplitAllMenuItem_Click));
			ContextMenuStrip.Items.Add(unsplitallMenu);

			if (profile != null)
			{
				// Merge menus for the profile under the mouse.
				ContextMenuStrip.Items.Add(new ToolStripMenuItem("-"));

				{
					ToolStripMenuItem mergeMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Merge w/Previous Date"), null, new EventHandler(MergeMenuItem_Click));
					mergeMenu.Tag = profile;
					ContextMenuStrip.Items.Add(mergeMenu);
				}
				if (IsProfileReservable(profile.Settings))
				{
					ToolStripMenuItem unsplitmergeMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Un-Merge Profiles"), null, new EventHandler(UnMergeMenuItem_Click));
					unsplitmergeMenu.Tag = profile;
					ContextMenuStrip.Items.Add(unsplitmergeMenu);
				}
			}


			ContextMenuStrip.Items.Add(new ToolStripMenuItem("-"));
			// Reload data
			ToolStripMenuItem reloadMenu = new ToolStripMenuItem(ResourceManager.GetResourceString(this.GetType(), "Reload Profile Data"), null, new EventHandler(ReloadMenuItem_Click));
			ContextMenuStrip.Items.Add(reloadMenu);
		}

		void ProperiesMenuItem_Click(object sender, EventArgs e)
		{
			ToolStripMenuItem item = sender as ToolStripMenuItem;

			IConfigurable[] objects = item.Tag as IConfigurable[];
			if (objects != null && objects.Length > 0)
			{
				string objectname = string.Empty;
                string objectid = string.Empty;
                string category = string.Empty;
				foreach (IConfigurable obj in objects)
				{
					// A UserObject stops the search with its name and id. Otherwise, the category
					// of the last object checked is used.
					if (obj is UserObject)
					{
						objectname = obj.ObjectName;
                        objectid = obj.ObjectId;
						break;
					}
					category = obj.Category;
				}
				if (ConfigurationRequest != null)
					ConfigurationRequest(this, new ConfigurationRequestEventArgs(objectname, objectid, category, mMenuPosition));
			}
		}

		void SplitMenuItem_Click(object sender, EventArgs e)
		{
			ToolStripMenuItem item = sender as ToolStripMenuItem;

			Profile profile = item.Tag as Profile;
			if (profile != null)
			{
				profile.IsSplit = true;
				DoRefresh(false);
			}
		}

		void UnSplitMenuItem_Click(object sender, EventArgs e)
		{
			ToolStripMenuItem item = sender as ToolStripMenuItem;

			Profile profile = item.Tag as Profile;
			if (profile != null)
			{
				profile.IsSplit = false;
				DoRefresh(false);
			}
		}
		void SplitAllMenuItem_Click(object sender, EventArgs e)
		{
			this.Split = true;
		}
		void UnSplitAllMenuItem_Click(object sender, EventArgs e)
		{
			this.Split = false;
		}

		void MergeMenuItem_Click(object sender, EventArgs e)
		{
			// Check that the profile is actionable.
			ToolStripMenuItem item = sender as ToolStripMenuItem;

			Profile profile = item.Tag as Profile;
			if (profile != null)
			{
				// Find the previous profile.
				Profile nextProfile = mProfileCollection.GetPreviousDisplayItem(profile) as Profile;
				if (nextProfile == null)
				{
					Tracing.InfoTrace("ProfileChart.MergeMenuItem_Click(), No preceeding profile.");
					return;
				}
					
				// Make sure the previous profile is the next one with data.
				while (nextProfile.Data == null || nextProfile.Data.Count == 0)
				{
					Profile np2 = mProfileCollection.GetPreviousDisplayItem(nextProfile) as Profile;
					if (np2 != null)
					{
						nextProfile = np2;
					}
					else
						break;
				}

                // Combine profiles into a new custom profile.

                // Remove both profiles from the reserved list and the collection.
                mReservedProfiles.Remove(profile.Settings);
                mProfileCollection.Remove(profile);
                profile.Data?.Dispose();
                mReservedProfiles.Remove(nextProfile.Settings);
                mProfileCollection.Remove(nextProfile);
                nextProfile.Data?.Dispose();

                // Build a custom profile combining the two.
                List<ProfileSession> l = new List<ProfileSession>();
                l.AddRange(profile.Settings.ProfileSessions);
                l.AddRange(nextProfile.Settings.ProfileSessions);
                // The merged profile takes the split mode of the profile that was clicked.
                var sets = new ProfileSettings(l.ToArray(), profile.Settings.IsSplit);
                mReservedProfiles.Add(sets);

                // Create a new custom profile, and place it into 
                // the list of active profiles.
                TPOInterval interval = new TPOInterval(mProfileProperties.MinutesPerSymbol);
				Profile nprofile = new Profile(this, interval, sets);
                nprofile.Update();
				nprofile.UpdateLayout();
				mProfileCollection.AddItem(nprofile);

				DoRefresh(false);
			}
		}
		void UnMergeMenuItem_Click(object sender, EventArgs e)
		{
			// Check that the profile is actionable.
			ToolStripMenuItem item = sender as ToolStripMenuItem;

			Profile profile = item.Tag as Profile;
			if (profile != null)
			{
                // Release the profile settings for this object, and rebuild
                // the profile list.
				mReservedProfiles.Remove(profile.Settings);

				ReBuildProfiles();
			}
		}
		
		void ReloadMenuItem_Click(object sender, EventArgs e)
		{
			ReloadData();
		}
		void DumpProfiles()
		{
			Profile[] visprofiles = mTimeScale.GetVisibleProfiles();
			Dictionary<string, Profile> vishash = new Dictionary<string, Profile>();
			foreach (Profile p in visprofiles)
			{ vishash[p.DateRange.ToString()] = p; }

			foreach (Profile p in mProfileCollection)
			{
				Tracing.InfoTrace("PROFILE: {0}, Visible: {1}, Count: {2}, PriceRange: {3}",
					p.DateRange,
					vishash.ContainsKey(p.DateRange.ToString()),
					p.Data.Count,
					p.Data.PriceRange);
			}

			// Dump current profile.
			ProfileData data = mHostData != null ? mHostData.GetProfileData(new DateTime(2011, 6, 23)) : null;
			if (data != null)
			{
				Tracing.InfoTrace("HOST PROFILE: 6/23, Count: {0}, PriceRange: {1}", data.Count, data.PriceRange);
			}
		}
        

		#endregion // Context Menu

		#region Rendering

		private void PaintProfile(Graphics g, bool hasbuffered)
		{			
			// Save graphics state.
			GraphicsState gsave = g.Save();

			try
			{
				// Configure global graphics state based upon user settings.
				if (mChartProperties.HighQualityRendering)
				{
					g.SmoothingMode = SmoothingMode.HighQuality;
				}
				else
				{
					// Super smooth and crisp vs. High Quality, effect appears to make little difference.
					g.SmoothingMode = SmoothingMode.HighSpeed;
				}

				// Layout gridlines.
				List<float> gridBreaks = mPriceScale.GetGridlineBreaks();

				// gridpen and plotbkgnd are created for each paint and never disposed.
				Pen gridpen = new Pen(mChartProperties.GridlineColor);
				Brush plotbkgnd = new SolidBrush(mChartProperties.PlotBackgroundColor);

				// Paint background and borders.
				// Fill rect first to simplify the clipping structure.
				g.FillRectangle(plotbkgnd, mLayout.PlotAreaRect);

				// Paint gridlines, clipped to the plot area because the details area
				// paints over the top of the gridlines
				if (ChartProperties.ShowGridlines)
				{
					// Save graphics state (clip to plot window)
					GraphicsState gsave2 = g.Save();
					g.SetClip(mLayout.PlotAreaRect);

					try
					{
						// Draw each gridline.
						for (int i = 0; i < gridBreaks.Count; i++)
						{
							g.DrawLine(gridpen, mLayout.PlotAreaRect.Left, gridBreaks[i], mLayout.PlotAreaRect.Right, gridBreaks[i]);
						}
					}
					catch (System.Exception ex)
					{
						Tracing.ErrorTrace("ProfileChart.PaintProfile(), Render error drawing gridlines: {0}", ex);
					}
					finally
					{
						// Restore graphics state.
						g.Restore(gsave2);

					}
				}


				// Paint timeline
				if (mChartProperties.TimelineVisible)
				{
					mTimeline.Paint(g, mLayout.TimelineRect);
				}

				// Paint scales.
				if (!hasbuffered)
				{
					if (mChartProperties.TimeScaleVisible)
					{
						mTimeScale.Paint(g, mLayout.TimeScaleRect);
					}

					// Paint price scales.
					if (mChartProperties.PriceScalePosition == ValueScalePosition.Left)
					{
						mPriceScale.Paint(g, mLayout.PriceScale1Rect);
					}
					else if (mChartProperties.PriceScalePosition == ValueScalePosition.Right)
					{
						mPriceScale.Paint(g, mLayout.PriceScale2Rect);
					}
					else if (mChartProperties.PriceScalePosition == ValueScalePosition.Both)
					{
						mPriceScale.Paint(g, mLayout.PriceScale1Rect);
						mPriceScale.Paint(g, mLayout.PriceScale2Rect);
					}
					// Don't paint if ValueScalePosition.None
				}


				// Draw outline around ProfilePlotArea.
				using (Pen outlinepen = new Pen(ForeColor))
				{
					g.DrawRectangle(outlinepen,
						mLayout.PlotAreaRect.X - 1,
						mLayout.PlotAreaRect.Y - 1,
						mLayout.PlotAreaRect.Width + 1,
						mLayout.PlotAreaRect.Height + 1);
				}

				// Draw position indicator.
				if (mChartProperties.ShowCrosshairs && mMouseTrackPrice.HasValue)
				{
					Point p = MousePosition;
					p = PointToClient(p);
					if (this.ClientRectangle.Contains(p))
					{
						GraphicsState gsave2 = g.Save();
						RectangleF r = mLayout.PlotAreaRect;
						// The clip is widened by 2 pixels on each side, so the band's 1-pixel
						// overhang at both edges stays visible.
						r.Inflate(2, 0);
						g.SetClip(r);

						try
						{

							if (mChartProperties.PriceScalePosition == ValueScalePosition.Both)
							{
								mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale1Rect, ValueScalePosition.Left, mMouseTrackPrice.Value, Color.Blue);
								mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale2Rect, ValueScalePosition.Right, mMouseTrackPrice.Value, Color.Blue);
							}
							else if (mChartProperties.PriceScalePosition == ValueScalePosition.Left)
							{
								mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale1Rect, ValueScalePosition.Left, mMouseTrackPrice.Value, Color.Blue);
							}
							else if (mChartProperties.PriceScalePosition == ValueScalePosition.Right)
							{
								mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale2Rect, ValueScalePosition.Right, mMouseTrackPrice.Value, Color.Blue);
							}

							Brush br = new SolidBrush(DrawingUtil.Lighten(Color.Blue, 180));
							
							Range<float> yrange = mPriceScale.GetValuePositionRange(mMouseTrackPrice.Value);

							RectangleF bounds = new RectangleF(
								 this.mLayout.PlotAreaRect.X - 1,
								 yrange.Start,
								 this.mLayout.PlotAreaRect.Width + 2,
								 Range.Diff(yrange));

							g.FillRectangle(br, bounds);
							g.DrawLine(Pens.Blue, bounds.Left, bounds.Top, bounds.Right, bounds.Top);
							g.DrawLine(Pens.Blue, bounds.Left, bounds.Bottom, bounds.Right, bounds.Bottom);
							br.Dispose();
						}
						catch (System.Exception ex)
						{
							Tracing.ErrorTrace("ProfileChart.PaintProfile(), Error rendering crosshair: {0}", ex);
						}
						finally
						{
							g.Restore(gsave2);
						}
					}
				}

				// Paint highlight section.
				if (this.ChartProperties.HighlightPOC && mProfileCollection.Count > 0)
				{
					// Highlights always use the newest profile in the collection, whether or not
					// it is visible.
					Profile p = mProfileCollection.GetLastItem() as Profile;
					Price poc = p.POC;

					if (this.ChartProperties.PriceScalePosition == ValueScalePosition.Left
						|| this.ChartProperties.PriceScalePosition == ValueScalePosition.Both)
						mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale1Rect, ValueScalePosition.Left, poc, this.DisplayProperties.POCColor);
					if (this.ChartProperties.PriceScalePosition == ValueScalePosition.Right
						|| this.ChartProperties.PriceScalePosition == ValueScalePosition.Both)
						mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale2Rect, ValueScalePosition.Right, poc, this.DisplayProperties.POCColor);
				}
				if (this.ChartProperties.HighlightPOCvo && mProfileCollection.Count > 0)
				{
					Profile p = mProfileCollection.GetLastItem() as Profile;
					Price pocvo = p.POCvo;
					float pocvoOffset = 0f;
					// When the POC and POCvo are at the same price, the POCvo label is shifted by
					// 5 so the two labels do not overlap.
					if (p.POCvo == p.POC)
						pocvoOffset = 5f;

					if (this.ChartProperties.PriceScalePosition == ValueScalePosition.Left
						|| this.ChartProperties.PriceScalePosition == ValueScalePosition.Both)
						mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale1Rect, pocvoOffset, ValueScalePosition.Left, pocvo, this.DisplayProperties.POCvoColor);
					if (this.ChartProperties.PriceScalePosition == ValueScalePosition.Right
						|| this.ChartProperties.PriceScalePosition == ValueScalePosition.Both)
						mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale2Rect, pocvoOffset, ValueScalePosition.Right, pocvo, this.DisplayProperties.POCvoColor);
				}
				if (this.ChartProperties.HighlightLastTrade && mProfileCollection.Count > 0)
				{
					Profile p = mProfileCollection.GetLastItem() as Profile;
					Price lasttrade = p.LastTradePrice;
					float ltOffset = 0f;
					// The last-trade label is shifted 10 when it matches both levels and 5 when it
					// matches one, so it sits beside the labels already drawn.
					if (p.LastTradePrice == p.POC && p.LastTradePrice == p.POCvo)
						ltOffset = 10f;
					else if (p.LastTradePrice == p.POC || p.LastTradePrice == p.POCvo)
						ltOffset = 5f;

					if (this.ChartProperties.PriceScalePosition == ValueScalePosition.Left
						|| this.ChartProperties.PriceScalePosition == ValueScalePosition.Both)
						mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale1Rect, ltOffset, ValueScalePosition.Left, lasttrade, Color.DarkGreen);
					if (this.ChartProperties.PriceScalePosition == ValueScalePosition.Right
						|| this.ChartProperties.PriceScalePosition == ValueScalePosition.Both)
						mPriceScale.PaintScaleTrackLabel(g, mLayout.PriceScale2Rect, ltOffset, ValueScalePosition.Right, lasttrade, Color.DarkGreen); 
				}

				// paint visible profiles.
				Profile[] profiles = mTimeScale.GetVisibleProfiles();

				// Save graphics state (clip to plot window)
				GraphicsState gsave3 = g.Save();
				try
				{
					g.SetClip(mLayout.PlotAreaRect);

					for (int i = 0; i < profiles.Length; i++)
					{
						try
						{
							Profile profile = profiles[i];

							RectangleF rc = new RectangleF(profile.PlotPosition, mLayout.PlotAreaRect.Top, profile.Width, mLayout.PlotAreaRect.Height);
							profile.Paint(g, rc, this.Font);
							// Records hit regions during painting. Mouse hit-testing and the
							// context menu depend on the most recent paint.
							mProfileRegions.Add(new RectFRegion(rc, profile));
						}
						catch (System.Exception ex)
						{
							Tracing.ErrorTrace("ProfileChart.Paint(), Rendering error during profile draw: {0}", ex);
						}
					}
				}
				catch (System.Exception ex)
				{
					Tracing.ErrorTrace("ProfileChart.Paint(), Rendering error during profile draw: {0}", ex);
				}
				finally
				{
					g.Restore(gsave3);
				}

                // Draw scale reset button.
                RectangleF resetrect = new RectangleF(
                    mLayout.PlotAreaRect.Right + 2, 
                    mLayout.PlotAreaRect.Bottom + 2,11,11);

                // The 11x11 button normally sits just past the bottom-right corner of the plot. It
                // moves 15 pixels left when there is no right price scale.
                if (mChartProperties.PriceScalePosition != ValueScalePosition.Right
                    && mChartProperties.PriceScalePosition != ValueScalePosition.Both)
                {
                    resetrect.Offset(-15, 0);
                }

                g.FillRectangle(Brushes.White, resetrect);
                g.DrawRectangle(Pens.DarkGray, resetrect.X, resetrect.Y, resetrect.Width, resetrect.Height);
                g.DrawLine(Pens.Black, resetrect.X + 2, resetrect.Y + 2, resetrect.X + 9, resetrect.Y + 9);
                g.DrawLine(Pens.Black, resetrect.X + 2, resetrect.Y + 9, resetrect.X + 9, resetrect.Y + 9);
                g.DrawLine(Pens.Black, resetrect.X + 9, resetrect.Y + 2, resetrect.X + 9, resetrect.Y + 9);
                // The button's rectangle is known only after the first paint, and OnMouseDown
                // reads it.
                mLayout.ScaleResetButtonRect = resetrect;

				// Copyright string.
				using ( DisposableCollection dc = new DisposableCollection() )
				{
					string copystr = String.Format("©{0:yyyy} Example Markets", HighResolutionDateTime.Now);
					Font cfont = new Font("Arial", 8);
					dc.Add(cfont);

					StringFormat cformat = new StringFormat();
					cformat.Trimming = StringTrimming.None;
					cformat.Alignment = StringAlignment.Near;
					cformat.LineAlignment = StringAlignment.Far;
					cformat.FormatFlags |= StringFormatFlags.NoWrap;
					dc.Add(cformat);

					PointF cpt = new PointF(this.ClientRectangle.Left, this.ClientRectangle.Bottom);
					Brush cbrush = new SolidBrush(this.ForeColor);
					dc.Add(cbrush);

					g.DrawString(copystr, cfont, cbrush, cpt, cformat);
				}
			}
			catch (System.Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.Paint(), Rendering error: {0}", ex);
			}
			finally
			{
				// Restore graphics state.
				g.Restore(gsave);
			}

		}


		private void PaintNoData(Graphics g)
		{
			// Save graphics state.
			GraphicsState gsave = g.Save();

			// Paint within try/block to allow for the situation
			// where the control is resized to zero (happens in some
			// end-user situations) and CxErrors are not thrown,
			// but variables like plotrect are not all refreshed
			// from scratch and data model is now out-of-line
			// with the UI.
			try
			{
				using (DisposableCollection dc = new DisposableCollection())
				{
					Rectangle plotRect = ClientRectangle;
					g.SmoothingMode = SmoothingMode.AntiAlias;

					Brush bgbrush = new SolidBrush(Color.Gray);
					dc.Add(bgbrush);
					Pen border = new Pen(Color.White, 2);
					dc.Add(border);
					Brush textbrush = new SolidBrush(Color.White);
					dc.Add(textbrush);

					StringFormat msgFormat = new StringFormat(StringFormat.GenericTypographic);
					msgFormat.Trimming = StringTrimming.None;
					msgFormat.Alignment = StringAlignment.Center;
					msgFormat.LineAlignment = StringAlignment.Center;
					msgFormat.FormatFlags |= StringFormatFlags.NoWrap;
					dc.Add(msgFormat);

					Font nodatafont = new Font(Font.FontFamily, 15, FontStyle.Bold);
					dc.Add(nodatafont);

					string noDataString = "NO DATA";
					float noDataOffset = 0;

					if (mChartState == ChartState.LoadingData)
						noDataString = "Loading...";

					SizeF size = g.MeasureString(noDataString, nodatafont, new PointF(0, 0), msgFormat);

					// The measured text is doubled in each direction to give padding. For example,
					// 90x20 text gives a 180x40 box.
					size.Height = size.Height * 2;
					size.Width = size.Width * 2;


					RectangleF msg = new RectangleF(
						plotRect.X + (plotRect.Width / 2 - size.Width / 2),
						plotRect.Y + (plotRect.Height / 2 - size.Height / 2),
						size.Width,
						size.Height);

					GraphicsPath path = DrawingUtil.CreateRoundedRectanglePath(msg, 8);
					dc.Add(path);

					g.FillPath(bgbrush, path);
					g.DrawPath(border, path);

					// Draw text with offset.
					RectangleF border2 = msg;
					border2.Offset(0, noDataOffset);

					g.DrawString(noDataString, nodatafont, textbrush, border2, msgFormat);

					// If loading, draw missing data portion.
					if (mChartState == ChartState.LoadingData)
					{
						// Create the borders
						RectangleF anim = new RectangleF(msg.Left + 15, msg.Bottom - 13, msg.Width - 29, 7);
						path = DrawingUtil.CreateRoundedRectanglePath(anim, 2);
						dc.Add(path);

						g.DrawPath(Pens.White, path);

						// Draw the circle
						float movepct = (float)((HighResolutionDateTime.Now.Subtract(mAnimStart)).TotalMilliseconds % 1500) / 1500.0f;
						float circlerange = anim.Width - 2;

						RectangleF circle = new RectangleF(anim.Left + 1, anim.Top + 1, anim.Height - 2, anim.Height - 2);
						circle.Offset(movepct * circlerange, 0);

						g.FillEllipse(Brushes.White, circle);
					}
				}
			}
			catch (System.Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.PaintNoData(), Rendering error: {0}", ex);
			}
			finally
			{
				// Restore graphics state.
				g.Restore(gsave);
			}
		}
		#endregion // Rendering

		#region Output Renderer

		public void CopyImageToClipboard()
		{
			const int IAttempts = 3;
			try
			{
				// Create workspace for drawing.
				using (DisposableCollection dc = new DisposableCollection())
				{
					Graphics g = this.CreateGraphics();
					dc.Add(g);

					// Create image with the same pixel format as the screen, so
					// it doesn't look ugly when pasting the file into a document.
					Image img = new Bitmap(this.ClientSize.Width, this.ClientSize.Height, g);
					dc.Add(img);

					// Attach a new graphics object to the buffer.
					Graphics bufferG = Graphics.FromImage(img);
					dc.Add(bufferG);

					// Draw into the buffer, which will attach to the image.
					PaintEventArgs e = new PaintEventArgs(bufferG, new Rectangle(0, 0, img.Width, img.Height));
					dc.Add(e);
					((IOutputRenderer)this).RenderToDevice(e);

					// Attach the buffer image to the clipboard.
					int attempt = 0;
					// Up to 3 attempts. Setting attempt to IAttempts on success ends the loop.
					while (attempt < IAttempts)
					{
						try
						{
						    // The second argument keeps the data on the clipboard after the
						    // application exits.
						    Clipboard.SetDataObject(img,true);
							attempt = IAttempts;
						}
						catch (Exception ex)
						{
							attempt++;
							if (attempt >= IAttempts)
							{
								Tracing.ErrorTrace("ProfileChart.CopyImageToClipboard(), Attempt {0} of {1} failed. Aborting. Error: {2}", attempt, IAttempts, ex);
							}
							else
							{
                                Tracing.ErrorTrace("ProfileChart.CopyImageToClipboard(), Attempt {0} of {1} failed. Retrying... Error: {2}", attempt, IAttempts, ex);
							}
						}
					}
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ProfileChart.CopyImageToClipboard(), Error: {0}", e);
			}
		}

		public System.Drawing.Printing.PrintDocument GetPrintDocument()
		{
			// This Graphics object is only used to read DPI values and is never disposed.
			Graphics g = this.CreateGraphics();
			float dpiX = g.DpiX;
			float dpiY = g.DpiY;

			// Create document for renderer.
			PrintDocument doc = new ChartPrintDocument(this);
			return doc;
		}

		#region IOutputRenderer Members

		void IOutputRenderer.RenderToDevice(PaintEventArgs p)
		{
			try
			{
				Graphics g = p.Graphics;

				// Passes false so the scales are drawn too, because the output device has no
				// buffered frame to reuse.
				PaintProfile(g, false);

				if (mChartState == ChartState.NoData || mChartState == ChartState.LoadingData)
					PaintNoData(g);
			}
			catch (Exception ex)
			{
				Tracing.InfoTrace("ProfileChart.RenderToDevice(), Render error: {0}", ex);
			}
		}
		Size IOutputRenderer.RenderSize { get { return this.Size; } }

		#endregion

		#endregion

		#region Overrides

		public override void Refresh()
		{
			DoRefresh(false);
		}
		/// <summary>
		/// Outside design mode the background is not erased, because OnPaint covers the whole area
		/// from the back buffer. Erasing would cause flicker.
		/// </summary>
		protected override void OnPaintBackground(PaintEventArgs e)
		{
			if (this.DesignMode)
			{
				e.Graphics.Clear(SystemColors.AppWorkspace);
			}
		}
		protected override void OnPaint(PaintEventArgs e)
		{
			if (mBeginUpdateCounter != 0)
			{
				return;
			}

			// Start each invocation of render fresh.
			mProfileRegions.Clear();

			try
			{
				// Compute missing layout elements.
				if (mLayout == null)
				{
					RefreshLayout();
				}

				bool hasbuffered = mBackBufferCurrent;

				// Use a buffered graphics context to paint smoothly.
				if (mBackBuffer == null)
				{
					mBackBuffer = mBufferContext.Allocate(e.Graphics, DisplayRectangle);
					hasbuffered = false;
				}

				if (!hasbuffered)
				{
					// Background color
					mBackBuffer.Graphics.Clear(BackColor);
					
					// Draw outer border.
					ControlPaint.DrawBorder(mBackBuffer.Graphics, ClientRectangle, BackColor, ButtonBorderStyle.Solid);
				}

				PaintProfile(mBackBuffer.Graphics, hasbuffered);
				if (mChartState == ChartState.NoData || mChartState == ChartState.LoadingData)
				{
					this.PaintNoData(mBackBuffer.Graphics);
				}
				mBackBuffer.Render(e.Graphics);

				mBackBufferCurrent = true;
			}
			catch (System.Exception ex)
			{
				Tracing.ErrorTrace("ProfileChart.OnPaint(), Paint handler caught exception: {0}", ex);
			}
		}
		protected override void OnSizeChanged(EventArgs e)
		{
			// Invalidate the graphics backbuffer.
			mBackBufferCurrent = false;
			// The buffer is sized to the old client area, so it is dropped and allocated again at
			// the next paint.
			if (mBackBuffer != null)
			{
				mBackBuffer.Dispose();
				mBackBuffer = null;
			}

			base.OnSizeChanged(e);
			RefreshLayout();
			DoRefresh(false);

            // Load new trade dates when the time scale is showing the
            // last profile.
            if (!mChartProperties.SingleProfileView &&
                mMarketHandler != null && 
                mTimeScale.ScrollOffset + mLayout.PlotAreaRect.Width > mProfileCollection.Height)
            {
                mMarketHandler.LoadNextTradeDate();
            }
		}
		protected override void OnMouseMove(MouseEventArgs e)
		{
			Point loc = new Point(e.X, e.Y);

			// See if we have a profile around here.
			Profile prof = GetProfileAtPosition(loc);

			if (prof != null)
			{
				// If over a profile, forward the event.
				prof.MouseMove(e);
			}

			// Kind of weird but the mouse handler for the scale needs to know
			// what position is being tracked; it wants to know when the track value
			// goes null if you scroll off the page too.
			mMouseTrackPrice = mPriceScale.GetPositionValue(e.Y);

			// Refresh control to display the crosshair, if active.
			DoRefresh(false);

			// Set cursor for the new mouse position.
			SetMouseCursor(loc);

			// Also track global mouse events.
			if (mMouseTarget != null)
			{
				mMouseTarget.MouseMove(e);
				DoRefresh(false);
			}
		}
		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);

			Focus();

			Point loc = new Point(e.X, e.Y);
			SetMouseCursor(loc);

			// Handle reset button clicks
			if (mLayout.ScaleResetButtonRect.Contains(loc))
			{
				ResetScales();
			}
			// Else forward to target if one is set already.
			else if (mMouseTarget != null)
			{
				mMouseTarget.MouseDown(e);
			}
			else if (mLayout.PriceScale1Rect.Contains(Point.Round(loc)) || mLayout.PriceScale2Rect.Contains(Point.Round(loc)))
			{
				// Allow scrolling on the price scale.
				bool scalemodifier = e.Button == MouseButtons.Right;
				mMouseTarget = PriceScale.Scroller.CreateScroller(new PriceScale.ScrollerParams(mPriceScale), loc, scalemodifier);
				if (scalemodifier)
				{
					mMouseMode = MouseMode.ScalingChart;
					ChangeCursor(ChartCursors.VScaleAdj);
				}
			}
			else if (mLayout.TimeScaleRect.Contains(Point.Round(loc)))
			{
				// Allow scrolling on the time scale.
				bool scalemodifier = e.Button == MouseButtons.Right;
				// In single-profile view a left drag on the time scale does nothing, because there
				// is nothing to scroll horizontally.
				if (!mChartProperties.SingleProfileView || scalemodifier)
				{
					mMouseTarget = TimeScale.Scroller.CreateScroller(new TimeScale.ScrollerParams(mTimeScale), loc, scalemodifier);
				}
                if (scalemodifier)
                {
                    mMouseMode = MouseMode.ScalingChart;
                    ChangeCursor(ChartCursors.HScaleAdj);
                }
			}
			else if (mLayout.PlotAreaRect.Contains(Point.Round(loc)))
			{
				// See if we have a profile around here.
				Profile prof = GetProfileAtPosition(loc);
				if (prof != null)
				{
					// Forward strike event to controls.
					prof.MouseDown(e);
				}

				// else allow scrolling on the plot area.
				if (!mChartProperties.SingleProfileView)
				{
					mMouseTarget = new MouseEventProxy(
						TimeScale.Scroller.CreateScroller(new TimeScale.ScrollerParams(mTimeScale), loc, false),
						PriceScale.Scroller.CreateScroller(new PriceScale.ScrollerParams(mPriceScale), loc, false));
					mMouseMode = MouseMode.DraggingChart;
					ChangeCursor(ChartCursors.HandClosed);
				}
				else
				{
					mMouseTarget = new MouseEventProxy(
						PriceScale.Scroller.CreateScroller(new PriceScale.ScrollerParams(mPriceScale), loc, false));
					mMouseMode = MouseMode.DraggingChart;
					ChangeCursor(ChartCursors.HandClosed);
				}
			}
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			Point loc = new Point(e.X, e.Y);
			mMouseMode = MouseMode.None;
			SetMouseCursor(loc);

			if (mMouseTarget != null)
			{
				mMouseTarget.MouseUp(e);
				// The target is released on any mouse-up, which ends the drag or scale gesture.
				mMouseTarget = null;
			}
			else
			{
				base.OnMouseUp(e);
			}
		}

		/// <summary>
		/// Override the mouse leave target to clear the crosshair, etc.
		/// </summary>
		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);
			mMouseTrackPrice = new Price?();
			// Refresh control to show the last track pointer
			DoRefresh(false);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			SetMouseCursor();

			if (e.KeyCode == Keys.A)
			{
				ToggleAutoScrollPriceScale();
			}
			else if (e.KeyCode == Keys.I)
			{
				ToggleInfo();
			}
			else if (e.KeyCode == Keys.X)
			{
				mChartProperties.ToggleShowCrosshairs();
				OnChartConfigChanged();
				DoRefresh(true);
			}
			else if (e.KeyCode == Keys.S)
			{
				ToggleSplit();
			}
			else if (e.KeyCode == Keys.Z)
			{
				ToggleSingleProfileMode();
			}
			else if (e.KeyCode == Keys.V)
			{
				ToggleVolume();
			}
			else if (e.KeyCode == Keys.Home)
			{
				ResetScales();
				OnChartConfigChanged();
				DoRefresh(false);
			}
			else if (e.KeyCode == Keys.Subtract || e.KeyCode == Keys.OemMinus)
			{
				// The minus key raises SymbolPriceRange (more ticks per row, zooming out) and plus
				// lowers it, so each key's effect is the reverse of its method name.
				ScalePricesIn();
			}
			else if (e.KeyCode == Keys.Add || e.KeyCode == Keys.Oemplus)
			{
				ScalePricesOut();
			}
		}

		protected override void OnKeyUp(KeyEventArgs e)
		{
			SetMouseCursor();
			base.OnKeyUp(e);
		}

        /// <summary>
        /// This override suppresses the context menu when the mouse position
        /// is outside the plot area.
        /// </summary>
        /// <param name="m"></param>
        protected override void WndProc(ref Message m)
        {
            if (m.Msg == (0x007B /*WM_CONTEXTMENU*/))
            {
                // WM_CONTEXTMENU gives screen coordinates in LParam. Keyboard-invoked menus send
                // -1,-1, which falls outside the plot and is suppressed.
                int mouseX = (short)(m.LParam.ToInt64() & 0xFFFF);
                int mouseY = (short)((m.LParam.ToInt64() >> 16) & 0xFFFF);
                Point mouseLocation = new Point(mouseX, mouseY);
                mouseLocation = PointToClient(mouseLocation);

                if (mLayout == null || !mLayout.PlotAreaRect.Contains(new PointF(mouseLocation.X, mouseLocation.Y)))
                {
                    // Don't pass the message on outside the plot area.
                    return; 
                }
            }
            base.WndProc(ref m);
        }

		#endregion // Overrides
	}
}
