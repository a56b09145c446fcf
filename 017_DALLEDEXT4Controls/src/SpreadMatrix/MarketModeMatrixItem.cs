/*
 * Shows a market's trading mode as a coloured marker followed by the mode name in the same colour,
 * inside a black 2-pixel frame. The constructor seeds the mode and colour from the market depth
 * and subscribes to depth updates. The handler copies both values from each update under SyncLock,
 * and OnCustomPaint draws only from these cached values. Dispose detaches the handler before the
 * base clears the market.
 */
using System;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Util;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Market mode matrix item.
    /// </summary>
    internal sealed class MarketModeMatrixItem : MarketMatrixItem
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
        /// Painted by its enum name through ToString.
        /// </summary>
        private MarketMode mMode;
        private Color mModeColor;

        /// <summary>
        /// MarketModeMatrixItem object initializer.
        /// </summary>
        /// <param name="owner"></param>
        /// <param name="row"></param>
        /// <param name="col"></param>
        /// <param name="mkt"></param>
        public MarketModeMatrixItem(IMatrixGridController owner, Int32 row, Int32 col, Market mkt)
            : base(owner, row, col, mkt)
        {
            // If reading the depth fails, the error is traced and no handler is attached, leaving
            // the default mode and colour.
            try
            {
                MarketDepth depth = Market.GetDepth();

                mMode = depth.Mode;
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
        /// Takes the mode and colour from the depth carried by the event and requests no repaint.
        /// </summary>
        private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            lock (SyncLock)
            {
                if (Market == null)
                    return;

                mMode = poDepth.Mode;
                mModeColor = poDepth.MarketModeColor;
            }
        }
        /// <summary>
        /// Display text.
        /// </summary>
        public override String Text
        {
            // Fixed text; the painted content comes from the cached mode instead.
            get { return "OOOO"; }
        }
        /// <summary>
        /// Value (ie: sort key).
        /// </summary>
        public override Double? Value
        {
            // Mode cells have no numeric sort key.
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
                // One column wide and as tall as all spanned rows.
                Rectangle cellDims = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
                    e.BoundingRect.Width, e.BoundingRect.Height * RowSpan);

                // The marker side follows the cell height rather than the font; e.g. height 18
                // gives an 11x11 marker at left+3 and top 18/2 - 11/2 - 1 = 3, using integer
                // division.
                Int32 markerSide = cellDims.Height - 7;
                Rectangle markerRect = new Rectangle(
                    cellDims.Left + 3,
                    (cellDims.Top + ((cellDims.Height / 2) - (markerSide / 2))) - 1,
                    markerSide,
                    markerSide);

                // The text area starts after the marker plus a gap equal to the marker's inset and
                // runs to the right edge; e.g. cell left 0 and width 100 with the marker at 3..14
                // give text from 17, 83 wide.
                Rectangle textRect = new Rectangle(
                    markerRect.Right + (markerRect.Left - cellDims.Left),
                    cellDims.Top,
                    cellDims.Right - (markerRect.Right + (markerRect.Left - cellDims.Left)),
                    cellDims.Height);

                e.Graphics.FillRectangle(e.GraphicsCache.GetBackgroundBrush(e.Style), cellDims);

                // A copy of the typographic format is added to the cache, then centred on both
                // axes with no trimming and no wrapping.
                StringFormat strFormat = new StringFormat(StringFormat.GenericTypographic);
                e.GraphicsCache.Add(strFormat);
                strFormat.Trimming = StringTrimming.None;
                strFormat.Alignment = StringAlignment.Center;
                strFormat.LineAlignment = StringAlignment.Center;
                strFormat.FormatFlags |= StringFormatFlags.NoWrap;

                Brush foreBrush = e.GraphicsCache.GetBrush(mModeColor);
                e.Graphics.DrawString(mMode.ToString(), Owner.Font, foreBrush, textRect, strFormat);
                DrawingUtil.DrawMarketModeIndicator(e.Graphics, markerRect, mModeColor, Theme.Instance.IsClassicTheme());

                // A 2-pixel black pen frames all four edges of the spanned rectangle instead of
                // PaintCellBorders.
                Pen borderPen = e.GraphicsCache.GetPen(Color.Black, 2f);
                e.Graphics.DrawLine(borderPen, cellDims.Left, cellDims.Top, cellDims.Left, cellDims.Bottom);
                e.Graphics.DrawLine(borderPen, cellDims.Right, cellDims.Top, cellDims.Right, cellDims.Bottom);
                e.Graphics.DrawLine(borderPen, cellDims.Left, cellDims.Top, cellDims.Right, cellDims.Top);
                e.Graphics.DrawLine(borderPen, cellDims.Left, cellDims.Bottom, cellDims.Right, cellDims.Bottom);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("MarketModeMatrixItem.OnCustomPaint(), Error: {0}", ex);
            }
            finally
            {
                // Set in finally, so the cell counts as handled even after a traced failure.
                e.Handled = true;
            }
        }
    }
}
