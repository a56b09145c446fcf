/*
 * Holds chart display settings and exposes them to configuration through IConfigurable. Bid,
 * offer, trade, settlement and value colors are read-only and pass through to the IThemeStyles
 * given at construction. The general style colors can be set and carry per-theme default
 * attributes. Market mode and header colors are plain public fields. GetMarketModeColor and
 * GetPNZColor map data states to these colors.
 */
using System;
using System.Security.Permissions;
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
	public enum TimePeriodConfig
	{
		ShowNone,
		ShowAll,
		ShowUseConfigured
	}

	[ConfigurableAttribute("Display Properties", "")]
	public class DisplayProperties : IConfigurable
	{
		public IThemeStyles Theme { get; }
		
		public Color BidColor => Theme.BidColor;

		public Color BidBackgroundColor => Theme.BidBackgroundColor;
		public Color BidPlotColor => Theme.BidPlotColor;

		public Color OfferColor => Theme.OfferColor;

		public Color OfferBackgroundColor => Theme.OfferBackgroundColor;
		public Color OfferPlotColor => Theme.OfferPlotColor;

		public Color TradeColor => Theme.TradeColor;
		public Color TradePlotColor => Theme.TradePlotColor;

		public Color SettlementColor => Theme.SettlementColor;
		public Color SettlementPlotColor => Theme.SettlementPlotColor;

		public Color PositiveValColor => Theme.PositiveValueColor;
		public Color NegativeValColor => Theme.NegativeValueColor;

		/// <summary>
		/// Created once per instance, so ObjectId stays the same for this object but differs
		/// between instances.
		/// </summary>
		private Guid mId = Guid.NewGuid();
#region General Style

		/// <summary>
		/// Defaults are listed per theme name as color strings: one for the empty name and one for
		/// Dark.
		/// </summary>
		[ThemeDefaultValue("", typeof(Color), "Black")]
		[ThemeDefaultValue("Dark", typeof(Color), "#808080")]
		public Color ForeColor { get; set; } = Color.Black;

		[ThemeDefaultValue("", typeof(Color), "Control")]
		[ThemeDefaultValue("Dark", typeof(Color), "#202020")]
		public Color BackColor { get; set; } = SystemColors.Control;

		[ThemeDefaultValue("", typeof(Color), "DarkGray")]
		[ThemeDefaultValue("Dark", typeof(Color), "#202020")]
		public Color CellBorderColor { get; set; } = Color.DarkGray;

		[ThemeDefaultValue("", typeof(Color), "#e4e2de")]
		[ThemeDefaultValue("Dark", typeof(Color), "#333333")]
		public Color SplitterColor { get; set; } = SystemColors.ControlLight;

		public Color HeaderColor = SystemColors.ControlLight;
		public string DisplayTheme = string.Empty;

	public Color MktModeOpenColor = Color.Green;
		public Color MktModePreOpenColor = Color.Orange;
		public Color MktModePreCloseColor = Color.Orange;
		public Color MktModeCrossColor = Color.Green;
		public Color MktModePreCrossColor = Color.Green;
		public Color MktClosedColor = Color.Red;
		public Color MktModeOtherColor = Color.Red;

		/// <summary>
		/// Internal, so only this assembly can create instances. Theme has no setter, so the styles
		/// stay fixed for the object's life.
		/// </summary>
		internal DisplayProperties(IThemeStyles styles)
		{
			Theme = styles;
		}

		/// <summary>
		/// True when no theme name is set; a null or an empty DisplayTheme both count.
		/// </summary>
		public bool ClassicTheme
		{
			get { return String.IsNullOrEmpty(this.DisplayTheme); }
		}
		#endregion

		#region Data Formatting
		/// <summary>
		/// PreCross and Crossed both map to MktModeCrossColor. Every mode not listed falls through
		/// to MktClosedColor.
		/// </summary>
		public Color GetMarketModeColor(MarketMode mode)
		{
			Color clr = MktClosedColor;
			switch(mode)
			{
				case MarketMode.PreOpen:	    clr = MktModePreOpenColor; break;
				case MarketMode.PreClose:	    clr = MktModePreCloseColor; break;
				case MarketMode.OpenOrCrossed:	clr = MktModeOpenColor; break;
				case MarketMode.PreCross:		clr = MktModeCrossColor; break;
				case MarketMode.Crossed:		clr = MktModeCrossColor; break;
				default:					clr = MktClosedColor; break;
			}
			return clr;
		}

		/// <summary>
		/// The sign picks the theme's positive or negative color. Exactly zero, and NaN (which
		/// fails both tests), give black.
		/// </summary>
		public Color GetPNZColor(double value)
		{
			if(value > 0)
				return PositiveValColor;
			if(value < 0)
				return NegativeValColor;
			return Color.Black;
		}

		#endregion

		#region IConfigurable Members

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
		/// No property is ever filtered out, and IsEnabled reports every one as enabled.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			bool isfiltered = false;
			return isfiltered;
		}
		public bool IsEnabled(string propertyname)
		{
			return true;
		}
		#endregion
	}
}
