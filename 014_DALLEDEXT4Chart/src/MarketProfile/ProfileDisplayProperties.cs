/*
 * A plain settings holder exposed through IConfigurable. Each public property carries a
 * PropertyConfig label, description and number, numbered 0 to 25 with no repeats, plus a
 * ComponentModel DefaultValue that equals its initializer. Nothing here reacts to a change; code
 * that draws reads the values when it needs them. GetTPOFont, the one method beyond the interface,
 * builds a new Font from FontSize on each call.
 */
using System;
using System.ComponentModel;
using System.Drawing;

using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// How the market profile is drawn: the letters' font and colours, and which of the price
    /// volumes, open/close, point of control, value areas, initial balance (and its extensions)
    /// and opening range are shown, in which colours.
    /// </summary>
    [Configurable("Market Profile Display", "How the market profile is drawn.")]
    internal class ProfileDisplayProperties : IConfigurable
    {
        /// <summary>
        /// The DefaultValue attribute and the initializer hold the same number. Changing a default
        /// means changing both; otherwise the value reported as the default and the value a new
        /// object starts with differ.
        /// </summary>
        [PropertyConfig("Font Size", "The TPO letters' font size.", 0)]
        [DefaultValue(9f)]
        public float FontSize { get; set; } = 9f;

        [PropertyConfig("Indicator Bar Width", "The width of the value-area and balance bars.", 1)]
        [DefaultValue(6)]
        public int IndicatorBarWidth { get; set; } = 6;

        /// <summary>
        /// Colour defaults are given as a type plus a name string, which the Color type converter
        /// turns into a colour, so the string must be a known colour name. Transparent here selects
        /// the per-period colours, as the first chip of MarketProfileColorMap does.
        /// </summary>
        [PropertyConfig("Symbol Color", "The TPO letters' colour (Transparent: by letter period).", 2)]
        [DefaultValue(typeof(Color), "Black")]
        public Color SymbolColor { get; set; } = Color.Black;

        /// <summary>
        /// An independent flag: it does not depend on SymbolColor being Transparent and does not
        /// change it.
        /// </summary>
        [PropertyConfig("Symbol Color Shading", "Shades the letters from light (early) to dark (late).", 3)]
        [DefaultValue(false)]
        public bool SymbolColorShading { get; set; } = false;

        [PropertyConfig("Shade On Volume", "Shades the rows by their volume.", 4)]
        [DefaultValue(false)]
        public bool ShadeOnVolume { get; set; } = false;

        [PropertyConfig("Volume Color", "The colour of the price volumes.", 5)]
        [DefaultValue(typeof(Color), "LightSteelBlue")]
        public Color VolumeColor { get; set; } = Color.LightSteelBlue;

        /// <summary>
        /// Flags and colours come in pairs: each Show property decides whether a mark is drawn, and
        /// the property after it gives its colour. The colour is stored even while its flag is off,
        /// so switching the flag back on restores the last colour.
        /// </summary>
        [PropertyConfig("Show Price Volumes", "Shows the volume traded at each price.", 6)]
        [DefaultValue(false)]
        public bool ShowPriceVolumes { get; set; } = false;

        [PropertyConfig("Price Volume Position", "Where the price volumes are drawn.", 7)]
        [DefaultValue(PriceVolumePosition.Right)]
        public PriceVolumePosition PriceVolumePosition { get; set; } = PriceVolumePosition.Right;

        [PropertyConfig("Show Open Close", "Marks the opening and closing prices.", 8)]
        [DefaultValue(true)]
        public bool ShowOpenClose { get; set; } = true;

        [PropertyConfig("Open Close Color", "The colour of the open and close marks.", 9)]
        [DefaultValue(typeof(Color), "Blue")]
        public Color OpenCloseColor { get; set; } = Color.Blue;

        [PropertyConfig("Show POC", "Marks the point of control.", 10)]
        [DefaultValue(true)]
        public bool ShowPOC { get; set; } = true;

        [PropertyConfig("POCColor", "The colour of the point of control.", 11)]
        [DefaultValue(typeof(Color), "Red")]
        public Color POCColor { get; set; } = Color.Red;

        /// <summary>
        /// The volume-based pairs (POCvo, VAvo) have their own flags, off by default, beside the
        /// plain POC and VA pairs, so either kind can be shown without the other.
        /// </summary>
        [PropertyConfig("Show POCvo", "Marks the volume point of control.", 12)]
        [DefaultValue(false)]
        public bool ShowPOCvo { get; set; } = false;

        [PropertyConfig("POCvo Color", "The colour of the volume point of control.", 13)]
        [DefaultValue(typeof(Color), "DarkOrange")]
        public Color POCvoColor { get; set; } = Color.DarkOrange;

        [PropertyConfig("Show VA", "Shows the value area.", 14)]
        [DefaultValue(true)]
        public bool ShowVA { get; set; } = true;

        [PropertyConfig("VAColor", "The colour of the value area.", 15)]
        [DefaultValue(typeof(Color), "Gold")]
        public Color VAColor { get; set; } = Color.Gold;

        [PropertyConfig("Show VAvo", "Shows the volume value area.", 16)]
        [DefaultValue(false)]
        public bool ShowVAvo { get; set; } = false;

        [PropertyConfig("VAvo Color", "The colour of the volume value area.", 17)]
        [DefaultValue(typeof(Color), "Khaki")]
        public Color VAvoColor { get; set; } = Color.Khaki;

        [PropertyConfig("Show IB", "Shows the initial balance.", 18)]
        [DefaultValue(true)]
        public bool ShowIB { get; set; } = true;

        [PropertyConfig("IBColor", "The colour of the initial balance.", 19)]
        [DefaultValue(typeof(Color), "SteelBlue")]
        public Color IBColor { get; set; } = Color.SteelBlue;

        /// <summary>
        /// Both extensions start hidden, while the initial balance itself starts shown; this class
        /// sets only their visibility and colour.
        /// </summary>
        [PropertyConfig("Show IBx1", "Shows the first initial-balance extension.", 20)]
        [DefaultValue(false)]
        public bool ShowIBx1 { get; set; } = false;

        [PropertyConfig("IBx1 Color", "The colour of the first extension.", 21)]
        [DefaultValue(typeof(Color), "LightBlue")]
        public Color IBx1Color { get; set; } = Color.LightBlue;

        [PropertyConfig("Show IBx2", "Shows the second initial-balance extension.", 22)]
        [DefaultValue(false)]
        public bool ShowIBx2 { get; set; } = false;

        [PropertyConfig("IBx2 Color", "The colour of the second extension.", 23)]
        [DefaultValue(typeof(Color), "LightCyan")]
        public Color IBx2Color { get; set; } = Color.LightCyan;

        [PropertyConfig("Show OR", "Shows the opening range.", 24)]
        [DefaultValue(false)]
        public bool ShowOR { get; set; } = false;

        [PropertyConfig("ORColor", "The colour of the opening range.", 25)]
        [DefaultValue(typeof(Color), "MediumPurple")]
        public Color ORColor { get; set; } = Color.MediumPurple;

        /// <summary>
        /// The font of the TPO letters (the caller disposes it).
        /// </summary>
        public Font GetTPOFont()
        {
            // Math.Max keeps the size at 1 or more, because constructing a Font with a size of
            // zero or less throws. GenericMonospace gives every letter the same width, so letters
            // in a column line up.
            return new Font(FontFamily.GenericMonospace, Math.Max(1f, FontSize), FontStyle.Regular);
        }

        public string ObjectName { get { return "Market Profile Display"; } }

        public string ObjectId { get { return "ProfileDisplayProperties"; } }

        public string Category { get { return "Profile"; } }

        /// <summary>
        /// No property is hidden or greyed out: every name returns false here and true in
        /// IsEnabled.
        /// </summary>
        public bool FilterProperty(string propertyname) { return false; }

        public bool IsEnabled(string propertyname) { return true; }
    }
}
