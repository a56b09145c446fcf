/*
 * Exposes spread matrix options to the configuration system and forwards changes to the owning
 * SpreadMatrixGridController. Some options are plain auto-properties, and some read and write the
 * controller or its Grid directly. The field-backed display modes call Update or RebuildMatrix
 * only when the value actually changes, so reassigning the same value causes no redraw. Font size
 * has two layers: a global size set from outside, and the matrix's own size, which follows the
 * global one only while the two are equal.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.ComponentModel;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.APIPlus;
namespace DALLEDEX.T4Controls.SpreadMatrix
{
	[Configurable("General", "General properties that apply to spread matrix as a whole.", UserDefaults=false)]
	public sealed class SpreadMatrixSettings : IConfigurable, IMatrixItemSettings
	{
		private SpreadMatrixGridController mMatrix;
		private Guid mId = Guid.NewGuid();
		private MarketDisplay mMarketDisplay = MarketDisplay.PriceAndVolume;
		private PriceDisplayMode mOutrightPriceDisplayMode = PriceDisplayMode.Price;
		private PriceDisplayMode mSpreadPriceDisplayMode = PriceDisplayMode.Price;
		private PositionDisplay mOutrightPositionDisplay = PositionDisplay.NetBuysSells;
		/// <summary>
		/// A value of 0 means no global size has been recorded yet; both FontSize and
		/// GlobalFontSize test for it.
		/// </summary>
		private int mGlobalFontSize = 0;
		internal SpreadMatrixSettings(SpreadMatrixGridController matrix)
		{
			mMatrix = matrix;
		}
		/// <summary>
		/// Starts Undefined and can be set only inside the assembly; FilterProperty reads it to
		/// decide which options to filter.
		/// </summary>
		[UserLevel(ConfigUserLevel.NonUser)]
		[PropertyConfig("Layout", "Change the layout of the spread matrix.")]
		public DisplayMode DisplayMode
		{
			get;
			internal set;
		} = DALLEDEX.T4Controls.SpreadMatrix.DisplayMode.Undefined;

		[PropertyConfig("Market Header Above", "Whether to display the market headers at the top of the matrix.", Restorable = false)]
		[UserLevel(ConfigUserLevel.Developer)]
		[System.ComponentModel.DefaultValue(true)]
		[RecomputeOnChange]
		public bool DisplayMarketHeaderAtTop
		{
			get;
			set;
		} = true;

		[PropertyConfig("Display Last Trade Price Row", "Whether to display the last trade price row for th eleg markets or not.")]
		[System.ComponentModel.DefaultValue(true)]
		[RecomputeOnChange]
		public bool DisplayLegMarketsLastTradePrice
		{
			get;
			set;
		} = true;
		
		[PropertyConfig("Display Net Change Row", "Whether to display the net change the leg markets or not.")]
		[System.ComponentModel.DefaultValue(false)]
		[RecomputeOnChange]
		public bool DisplayLegMarketsNetChange
		{
			get;
			set;
		} = false;

		[PropertyConfig("Display % Net Change Row", "Whether to display the % net change the leg markets or not.")]
		[System.ComponentModel.DefaultValue(false)]
		[RecomputeOnChange]
		public bool DisplayLegMarketsNetChangePercent
		{
			get;
			set;
		} = false;

		[PropertyConfig("Highlight Last Trade", "Whether to highlight the last trade price of the spread markets.")]
		[System.ComponentModel.DefaultValue(false)]
		public bool HighlightSpreadMarketslastTrade
		{
			get;
			set;
		} = false;

		/// <summary>
		/// No local field: reads and writes go straight to the controller's DisplayMarkets.
		/// </summary>
		[UserLevel(ConfigUserLevel.NonUser)]
		[PropertyConfig("Filter Markets", "Select which markets to display in the spread matrix.", Restorable = false)]
		public MuxValue DisplayMonths
		{
			get 
			{
				return mMatrix.DisplayMarkets;
			}
			set
			{
				mMatrix.DisplayMarkets = value;
			}
		}
		[PropertyConfig("Display", "Whether to display prices and volume or just prices.")]
		[System.ComponentModel.DefaultValue(MarketDisplay.PriceAndVolume)]
		public MarketDisplay BidOfferDisplay
		{
			get
			{
				return mMarketDisplay;
			}
			set
			{
				if (mMarketDisplay != value)
				{
					mMarketDisplay = value;
					mMatrix.Update();
				}
			}
		}

		[PropertyConfig("Outright Price Display", "Whether outright prices are displayed as Price or net change.")]
		[System.ComponentModel.DefaultValue(PriceDisplayMode.Price)]
		public PriceDisplayMode OutrightPriceDisplayMode
		{
			get
			{
				return mOutrightPriceDisplayMode;
			}
			set
			{
				if (mOutrightPriceDisplayMode!=value)
				{
					mOutrightPriceDisplayMode = value;
					mMatrix.Update();
				}
			}
		}
		[PropertyConfig("Display Theme", "The display theme last set.")]
		public string DisplayTheme
		{
			get;
			set;
		} = string.Empty;

		[PropertyConfig("Spread Price Display", "Whether spread prices are displayed as Price or net change.")]
		[System.ComponentModel.DefaultValue(PriceDisplayMode.Price)]
		public PriceDisplayMode SpreadPriceDisplayMode
		{
			get
			{
				return mSpreadPriceDisplayMode;
			}
			set
			{
				if (mSpreadPriceDisplayMode != value)
				{
					mSpreadPriceDisplayMode = value;
					mMatrix.Update();
				}
			}
		}
		[PropertyConfig("Outright Positions", "Format to display the outright positions on the matrix.")]
		[System.ComponentModel.DefaultValue(PositionDisplay.NetBuysSells)]
		public PositionDisplay OutrightPositionDisplay
		{
			get
			{
				return mOutrightPositionDisplay;
			}
			set
			{
				if (mOutrightPositionDisplay != value)
				{
					// Switching to or from None calls RebuildMatrix, while changing between two
					// formats other than None only calls Update.
					if (mOutrightPositionDisplay == PositionDisplay.None ||
							value == PositionDisplay.None)
					{
						mOutrightPositionDisplay = value;
						mMatrix.RebuildMatrix();
					}
					else
					{
						mOutrightPositionDisplay = value;
						mMatrix.Update();
					}
				}
			}
		}

		[PropertyConfig("Matrix Font Size", "The font size to use in the matrix.", MinValue = 2d, MaxValue = 22d)]
		[System.ComponentModel.DefaultValue(0)]
		public int FontSize 
		{ 
			// Reads back the Grid font size through Convert.ToInt32, which rounds halves to even,
			// so 8.5 reads as 8.
			get => Convert.ToInt32(mMatrix.Grid.Font.Size);
			set 
			{ 
				// A value of zero is replaced by the current global font size.
				if (value == 0) 
					value = mGlobalFontSize;
				// Replaces the Grid font on every set, keeping its family but always using the
				// regular style.
				mMatrix.Grid.Font = new Font(mMatrix.Grid.Font.FontFamily, value, FontStyle.Regular);  
			} 
		}
		[PropertyConfig("Background Color", "The display background color.")]
		[ThemeDefaultValue("", typeof(Color), nameof(SystemColors.Control))]
		[ThemeDefaultValue("Dark", typeof(Color), "#202020")]
		public Color BackgroundColor
		{
			get => mMatrix.Grid.BackColor;
			set => mMatrix.Grid.BackColor = value;
		}

		/// <summary>
		/// Has no configuration attributes, unlike the properties around it, and passes straight
		/// through to the Grid.
		/// </summary>
		public Color GridAppWorkspace
		{
			get => mMatrix.Grid.GridAppWorkspace;
			set => mMatrix.Grid.GridAppWorkspace = value;
		}

		public int GlobalFontSize 
		{ 
			get => mGlobalFontSize; 
			set 
			{
				// While the stored size is 0, an assignment only records the new size. After that,
				// the matrix font follows only if it still equals the old global size: with global
				// 9 and font 9, setting 11 sets FontSize to 11, but with font 12 the font stays
				// 12.
				if (mGlobalFontSize == 0)
					mGlobalFontSize = value;
				else if (mGlobalFontSize == FontSize)
					FontSize = value;
				mGlobalFontSize = value; 
			}
		}
		public string ObjectName
		{
			get
			{
				return "Spread Matrix";
			}
		}
		public string ObjectId
		{
			get
			{
				return mId.ToString();
			}
		}
		public string Category
		{
			get
			{
				return "General";
			}
		}

		/// <summary>
		/// Returns true for DisplayTheme in every layout. It also returns true for
		/// DisplayMarketHeaderAtTop and OutrightPositionDisplay in any layout other than
		/// CalendarSpreads and CalendarSpreadsSellBuy. Every other name returns false.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			if (propertyname=="DisplayTheme")
				return true;

			if (propertyname=="DisplayMarketHeaderAtTop" &&
				DisplayMode != DisplayMode.CalendarSpreads &&
				DisplayMode != DisplayMode.CalendarSpreadsSellBuy)
				return true;

			if (propertyname=="OutrightPositionDisplay" &&
				DisplayMode != DisplayMode.CalendarSpreads &&
				DisplayMode != DisplayMode.CalendarSpreadsSellBuy)
				return true;

			return false;
		}

		public bool IsEnabled(string propertyname)
		{
			return true;
		}

		/// <summary>
		/// Fixed at PriceOnly, whatever BidOfferDisplay is set to.
		/// </summary>
		public MarketDisplay LastTradeDisplay => MarketDisplay.PriceOnly;
	}
}
