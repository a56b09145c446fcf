/*
 * Shows a market's short description in a spread-matrix cell, optionally preceded by a coloured
 * market-mode marker. The constructor and the depth-update handler both refresh the same cached
 * description, mode, mode text and mode colour from the market, the handler under SyncLock.
 * Painting reads that cache: it fills the background, using a translucent highlight when the
 * owner's link highlights the market, then draws the marker and the description. The label mode
 * decides whether the marker appears, and Dispose detaches the handler before the base clears the
 * market.
 */
using System;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Util;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Market label matrix item.
    /// </summary>
    internal sealed class MarketLabelMatrixItem : MarketMatrixItem
    {
        /// <summary>
        /// Row span enumeration.
        /// </summary>
        public enum LabelRow : Int32
        {
            /// <summary>
            /// Not defined i.e.: use the overall top/ bottom setting as defined in owner.
            /// </summary>
            Single,

            /// <summary>
            /// Single row; top.
            /// </summary>
            Top,

            /// <summary>
            /// Single row; bottom.
            /// </summary>
            Bottom
        }

        /// <summary>
        /// Label rendering mode enumeration.
        /// </summary>
        public enum LabelMode : Int32
        {
            /// <summary>
            /// No mode indicator; just the description.
            /// </summary>
            MarketDescription,

            /// <summary>
            /// Mode indicator always present.
            /// </summary>
            WithMode,

            /// <summary>
            /// Mode indicator appears only when mode differs from the group's default.
            /// </summary>
            Hybrid
        }

        /// <summary>
        /// This initial value is replaced by the constructor argument.
        /// </summary>
        private LabelMode mLabelMode = LabelMode.MarketDescription;
        /// <summary>
        /// Only Bottom changes painting, by moving the drawn rectangle up one row height.
        /// </summary>
        private LabelRow mLabelRow;
        private String mMarketDescription;
        private MarketMode mMode;
        private String mModeText;
        private Color mModeColor;

        /// <summary>
        /// MarketLabelMatrixItem object initializer.
        /// <param name="owner"></param>
        /// <param name="row"></param>
        /// <param name="col"></param>
        /// <param name="mkt"></param>
        /// <param name="lblrow"></param>
        /// <param name="lblmode"></param>
        /// </summary>
        public MarketLabelMatrixItem(IMatrixGridController owner, Int32 row, Int32 col, Market mkt, LabelRow lblrow, LabelMode lblmode)
            : base(owner, row, col, mkt)
        {
            // Set before the try, so they hold even if reading the market fails.
            mLabelRow = lblrow;
            mLabelMode = lblmode;
            try
            {
                MarketDepth depth = Market.GetDepth();

                mMarketDescription = Market.Display.ShortDescription(false);
                mMode = depth.Mode;
                // Mode text is the enum value's description from ConfigUtil, not its name.
                mModeText = ConfigUtil.GetEnumValueDescription(mMode);
                mModeColor = depth.MarketModeColor;

                Market.MarketDepthUpdate += new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("MarketModeMatrixItem(), Error: {0}", ex);
            }
        }
        /// <summary>
        /// Dispose.
        /// </summary>
        public override void Dispose()
        {
            if (Market != null)
            {
                Market.MarketDepthUpdate -= new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
            }
            base.Dispose();
        }

        /// <summary>
        /// Ignores the depth argument and re-reads depth and description from the market; no
        /// repaint is requested, so the new values appear at the next paint.
        /// </summary>
        private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            lock (SyncLock)
            {
                if (Market == null)
                    return;

                MarketDepth depth = Market.GetDepth();

                mMarketDescription = Market.Display.ShortDescription(false);
                mMode = depth.Mode;
                mModeText = ConfigUtil.GetEnumValueDescription(mMode);
                mModeColor = depth.MarketModeColor;
            }
        }

        /// <summary>
        /// Display text.
        /// </summary>
        public override String Text
        {
            get
            {
                String strValue = "";
                // The same marker test as OnCustomPaint: always for WithMode, never for
                // MarketDescription, and for Hybrid only when the mode differs from the owner's
                // TopMarketMode. When it holds, a one-character prefix goes before the
                // description.
                if (mLabelMode == LabelMode.WithMode || (mLabelMode == LabelMode.Hybrid && mMode != Owner.TopMarketMode))
                    strValue = "O";
                return strValue + mMarketDescription;
            }
        }
        /// <summary>
        /// Value (ie: sort key).
        /// </summary>
        public override Double? Value
        {
            // Labels have no numeric sort key.
            get { return null; }
        }

        /// <summary>
        /// Perform custom paint into the grid cell.
        /// </summary>
        /// <param name="e"></param>
        public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
        {
            if (Market == null)
                return;

            if (e.IsBuffered)
                return;

            try
            {
                // The width covers one column and the height covers all spanned rows; e.g. RowSpan
                // 2 with a row height of 18 gives a rectangle 36 high.
                Rectangle cellDims = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
                    e.BoundingRect.Width, e.BoundingRect.Height * RowSpan);
                // A Bottom label moves the same tall rectangle up one row so that it starts on the
                // row above; e.g. Y 40 and height 18 give a top of 22.
                if (mLabelRow == LabelRow.Bottom)
                    cellDims.Offset(0, -1 * e.BoundingRect.Height);

                // For a highlighted market, the style background is passed through
                // GetHighlightedColor and drawn with alpha 100 instead of the plain background
                // brush.
                if (Owner.Link != null && Owner.Link.IsMarketHighlighted(Market))
                {
                    Color bkColor = GetHighlightedColor(e.Style.BackColor);
                    e.Graphics.FillRectangle(e.GraphicsCache.GetAlphaBrush(bkColor, 100), cellDims);
                }
                else
                {
                    e.Graphics.FillRectangle(e.GraphicsCache.GetBackgroundBrush(e.Style), cellDims);
                }

                Rectangle strRect = cellDims;

                if (mLabelMode == LabelMode.WithMode || (mLabelMode == LabelMode.Hybrid && mMode != Owner.TopMarketMode))
                {
                    // The marker is a square 3 pixels smaller than the font height, inset 3 pixels
                    // and centred vertically with a 1-pixel upward nudge; e.g. font height 15,
                    // cell top 0 and height 18 give a 12x12 marker at (3, 2).
                    Int32 markerSide = Owner.Font.Height - 3;
                    Rectangle markerRect = new Rectangle(
                        cellDims.Left + 3,
                        (cellDims.Top + ((cellDims.Height / 2) - (markerSide / 2))) - 1,
                        markerSide,
                        markerSide);

                    // The text starts at the marker's right edge and keeps the full cell height.
                    strRect = new Rectangle(
                        markerRect.Right,
                        cellDims.Top,
                        cellDims.Width - markerRect.Width,
                        cellDims.Height);

                    DrawingUtil.DrawMarketModeIndicator(e.Graphics, markerRect, mModeColor, Theme.Instance.IsClassicTheme());
                }

                StringFormat strFormat = GetDefaultStringFormat(e.GraphicsCache);
                Font font = e.GraphicsCache.GetFont(e.Style, Owner.Font);
                // The drawn string is the description alone, in the style's fore colour, even when
                // Text carries the prefix.
                e.Graphics.DrawString(mMarketDescription, font, e.GraphicsCache.GetBrush(e.Style.ForeColor), strRect, strFormat);

                PaintCellBorders(e.Graphics, e.GraphicsCache, cellDims);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("MarketLabelMatrixItem.OnCustomPaint(), Error: {0}", ex);
            }
            finally
            {
                // Set in finally, so the cell counts as handled even after a traced failure.
                e.Handled = true;
            }
        }
    }
}
