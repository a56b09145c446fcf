/*
 * Supplies the market ladder's colors and one margin setting as read-only properties. Each color
 * is read from Theme.Instance.Styles on every access, so a theme change shows on the next paint
 * without anything being cached here. Highlight variants pass a base theme color through
 * Draw.GetHighlightColor at each read. HeaderCellMargin is the only value this class stores.
 */
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Controls.MarketLadder
{
    public class DisplayProperties
    {

        /// <summary>
        /// Internal constructor, so only code in this assembly can create an instance.
        /// </summary>
        internal DisplayProperties() { }

        /// <summary>
        /// Defaults to 4 and is the only settable member; every other property is computed from the
        /// theme.
        /// </summary>
        public int HeaderCellMargin { get; set; } = 4;

        public Color BackgroundColor => Theme.Instance.Styles.GridAppWorkspace.BackColor;

        public Color GridCellBorder => Theme.Instance.Styles.GridDisplay.BorderColor;

        public Color HeaderGridlineColor => Theme.Instance.Styles.GridHeaderDisplay.BorderColor;

        public Color HeaderBackgroundColor => Theme.Instance.Styles.GridHeaderDisplay.BackColor;

        public Color PriceBackgroundColor => Theme.Instance.Styles.PriceDisplay.BackColor;

        /// <summary>
        /// Price cells have a second background, taken from the price style's AlternateBackColor
        /// instead of its BackColor.
        /// </summary>
        public Color PriceZeroBackgroundColor => Theme.Instance.Styles.PriceDisplay.AlternateBackColor;

        public Color HeaderForegroundColor => Theme.Instance.Styles.GridHeaderDisplay.FontColor;

        /// <summary>
        /// Trade, bid, offer and count pairs follow one pattern: the plain name reads the style's
        /// AlternateBackColor and the "Background" name reads its BackColor.
        /// </summary>
        public Color TradeColor => Theme.Instance.Styles.TradeDisplay.AlternateBackColor;

        public Color TradeColorBackground => Theme.Instance.Styles.TradeDisplay.BackColor;

        public Color SettlementColor => Theme.Instance.Styles.SettlementDisplay.BackColor;

        public Color HighColor => Theme.Instance.Styles.HighDisplay.FontColor;

        public Color LowColor => Theme.Instance.Styles.LowDisplay.FontColor;

        public Color BidOfferForeColor => Theme.Instance.Styles.SharedBidOfferDisplay.FontColor;

        public Color BidColor => Theme.Instance.Styles.BidDisplay.AlternateBackColor;

        public Color BidColorBackground => Theme.Instance.Styles.BidDisplay.BackColor;

        public Color BidCountColor => Theme.Instance.Styles.BidCountDisplay.AlternateBackColor;

        public Color BidCountColorBackground => Theme.Instance.Styles.BidCountDisplay.BackColor;

        /// <summary>
        /// Recomputed on every read, so a hot paint loop calls Draw.GetHighlightColor each time;
        /// cache the result locally if it is needed per cell.
        /// </summary>
        public Color BidColorHighlight => Draw.GetHighlightColor(Theme.Instance.Styles.BidDisplay.AlternateBackColor);
        public Color BidColorHighlightBackground => Draw.GetHighlightColor(Theme.Instance.Styles.BidDisplay.BackColor);

        public Color InactiveBid => Theme.Instance.Styles.InactiveBidDisplay.BackColor;

        public Color InactiveBidHighlight => Draw.GetHighlightColor(Theme.Instance.Styles.InactiveBidDisplay.BackColor);


        public Color OfferColor => Theme.Instance.Styles.OfferDisplay.AlternateBackColor;

        public Color OfferColorBackground => Theme.Instance.Styles.OfferDisplay.BackColor;

        public Color OfferCountColor => Theme.Instance.Styles.OfferCountDisplay.AlternateBackColor;

        public Color OfferCountColorBackground => Theme.Instance.Styles.OfferCountDisplay.BackColor;

        public Color OfferColorHighlight => Draw.GetHighlightColor(Theme.Instance.Styles.OfferDisplay.AlternateBackColor);
        /// <summary>
        /// Derives its color from OfferCountDisplay.BackColor, while OfferColorHighlight uses
        /// OfferDisplay.
        /// </summary>
        public Color OfferColorHighlightBackground => Draw.GetHighlightColor(Theme.Instance.Styles.OfferCountDisplay.BackColor);

        public Color InactiveOffer => Theme.Instance.Styles.InactiveOfferDisplay.BackColor;

        public Color InactiveOfferHighlight => Draw.GetHighlightColor(Theme.Instance.Styles.InactiveOfferDisplay.BackColor);


        public Color InactiveMyBid => Theme.Instance.Styles.InactiveMyBidDisplay.BackColor;

        public Color InactiveMyBidHighlight => Draw.GetHighlightColor(Theme.Instance.Styles.InactiveMyBidDisplay.BackColor);

        public Color InactiveMyOffer => Theme.Instance.Styles.InactiveMyOfferDisplay.BackColor;

        public Color InactiveMyOfferHighlight => Draw.GetHighlightColor(Theme.Instance.Styles.InactiveMyOfferDisplay.BackColor);

        public Color PitBidColorBackground => Theme.Instance.Styles.PitBidDisplay.BackColor;

        public Color PitOfferColorBackground => Theme.Instance.Styles.PitOfferDisplay.BackColor;

        /// <summary>
        /// A flag, not a color, read from ContractAxisUseBidOffer in the theme.
        /// </summary>
        public bool PriceColors => Theme.Instance.Styles.ContractAxisUseBidOffer;

        public Color HighColorBackground => Theme.Instance.Styles.HighDisplay.BackColor;

       
        public Color LowColorBackground => Theme.Instance.Styles.LowDisplay.BackColor;

        /// <summary>
        /// All four border properties return the same FlatStyleDisplay.BackColor, so the sides
        /// cannot differ unless these getters change.
        /// </summary>
        public Color LeftBorder => Theme.Instance.Styles.FlatStyleDisplay.BackColor;

        public Color TopBorder => Theme.Instance.Styles.FlatStyleDisplay.BackColor;

        public Color RightBorder => Theme.Instance.Styles.FlatStyleDisplay.BackColor;

        public Color BottomBorder => Theme.Instance.Styles.FlatStyleDisplay.BackColor;
    }
}
