using System;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Market aware matrix item.
    /// </summary>
    internal abstract class MarketMatrixItem : MatrixItem, IDisposable
    {
        private Market mMarket;

        /// <summary>
        /// MarketMatrixItem object initializer.
        /// </summary>
        public MarketMatrixItem(IMatrixGridController owner, Int32 row, Int32 col, Market mkt)
            : base(owner, row, col)
        {
            mMarket = mkt;
        }
        /// <summary>
        /// Dispose.
        /// </summary>
        public virtual void Dispose()
        {
            if (mMarket != null)
            {
                // After this, Market returns null; derived handlers and painters check for null to
                // stop work on a disposed item.
                mMarket = null;
            }
        }

        /// <summary>
        /// The market associated with the matrix item.
        /// </summary>
        public Market Market
        {
            get { return mMarket; }
        }
        /// <summary>
        /// Customize display style.
        /// </summary>
        /// <param name="e"></param>
        public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
        {
            base.OnCustomizeDisplayStyle(e);

            if (Owner.Link != null)
            {
                if (Owner.Link.IsMarketHighlighted(Market))
                {
                    e.Style.FontStyle = FontStyle.Bold;
                }
            }
        }


        /// <summary>
        /// Returns a bold version of the matrix font if the label corresponds
        /// to a highlighted market.
        /// </summary>
        /// <param name="gc"></param>
        /// <returns></returns>
        protected Font GetHighlightedFont(GraphicsCache gc)
        {
            if (Owner.Link != null)
            {
                if (Owner.Link.IsMarketHighlighted(Market))
                {
                    // A new bold Font is made on each call; adding it to the cache hands it over
                    // to be disposed there.
                    Font retval = new Font(Owner.Font, FontStyle.Bold);
                    gc.Add(retval);
                    return retval;
                }
            }
            // Otherwise the owner's shared font is returned; the caller must not dispose it.
            return Owner.Font;
        }
    }
}
