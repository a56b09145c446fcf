/*
 * Holds three supporting types for the MiniMarket control: event data that pairs a mouse point
 * with its HitInfo, a layout calculation that stacks the header bands and the depth area from top
 * to bottom, and the set of display toggles. Each toggle setter stores its flag and refreshes the
 * owning control. The layout reads those same flags through ViewOptions to decide which bands take
 * space.
 */
using System;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Linq;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.WinAPI;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Controls.MiniMarket.Input;

namespace DALLEDEX.T4Controls.MiniMarket
{
    public class MouseHitEventArgs : System.EventArgs
    {
        private System.Drawing.Point mPoint;
        private DALLEDEX.T4Controls.MiniMarket.HitInfo mHitInfo;

        internal MouseHitEventArgs(System.Drawing.Point pt, HitInfo inf)
        {
            this.mPoint = pt;
            this.mHitInfo = inf;
        }

        public System.Drawing.Point Point
        {
            get
            {
                return this.mPoint;
            }
        }

        public DALLEDEX.T4Controls.MiniMarket.HitInfo HitInfo
        {
            get
            {
                return this.mHitInfo;
            }
        }
    }

    internal class MultiMarketDisplayLayout
    {
        public System.Drawing.RectangleF ClientRect;
        public System.Drawing.RectangleF DisplayRect = new System.Drawing.RectangleF(0.0f, 0.0f, 0.0f, 0.0f);
        public float HeaderHeight;
        public float MonthHeaderHeight;
        public float HighPriceHeaderTop;
        public float DepthTop;
        public float DepthHeight;
        public float LowPriceHeaderTop;
        public float ModeHeaderTop;
        public float TTVHeaderTop;
        public float NetChangeHeaderTop;
        public float PriceHeaderWidth = 50.0f;
        public float MonthHeaderTop = 0.0f;
        public float MonthColumnWidth = 100.0f;
        private const int MinimumDepthHeight = 50;

        /// <summary>
        /// Stacks the bands from top to bottom: market header, net change, high price, depth, low
        /// price, market mode and TTV. Each optional band takes HeaderHeight only when its option
        /// is on. Example with height 400, market header 20, HeaderHeight 15 and every option on:
        /// net change at 20, high at 35, depth at 50 and 305 tall, low at 355, mode at 370 and TTV
        /// at 385, ending exactly at 400.
        /// </summary>
        public MultiMarketDisplayLayout(System.Drawing.RectangleF rect, float priceheaderwidth, float colwidth, float headerheight, float mktheaderheight, DALLEDEX.T4Controls.MiniMarket.MiniMarketDisplayType disptype, DALLEDEX.T4Controls.MiniMarket.ViewOptions opts)
        {
            this.ClientRect = rect;
            this.PriceHeaderWidth = priceheaderwidth;
            this.MonthColumnWidth = colwidth;
            this.HeaderHeight = headerheight;
            // Volume profile ignores the view options. It uses only the market header, the depth
            // area and one header band below it, and the other tops stay at zero.
            if (disptype == MiniMarketDisplayType.VolumeProfile)
            {
                this.MonthHeaderTop = 0.0f;
                this.MonthHeaderHeight = mktheaderheight;
                this.NetChangeHeaderTop = 0.0f;
                this.HighPriceHeaderTop = 0.0f;
                this.DepthTop = this.MonthHeaderTop + this.MonthHeaderHeight;
                this.DepthHeight = this.ClientRect.Height - this.MonthHeaderHeight - this.HeaderHeight;
                // Depth keeps at least 50 units even when the bands leave less room; in that case
                // the lower bands sit past the client height.
                this.DepthHeight = System.Math.Max(50.0f, this.DepthHeight);
                this.LowPriceHeaderTop = this.DepthTop + this.DepthHeight;
                this.ModeHeaderTop = 0.0f;
                this.TTVHeaderTop = 0.0f;
                this.DisplayRect = new System.Drawing.RectangleF(this.ClientRect.X + this.PriceHeaderWidth, this.DepthTop, this.ClientRect.Width - this.PriceHeaderWidth, this.DepthHeight);
            }
            else
            {
                this.MonthHeaderTop = 0.0f;
                this.MonthHeaderHeight = mktheaderheight;
                this.NetChangeHeaderTop = this.MonthHeaderTop + this.MonthHeaderHeight;
                this.HighPriceHeaderTop = opts.ShowNetChange ? this.NetChangeHeaderTop + this.HeaderHeight : this.NetChangeHeaderTop;
                this.DepthTop = opts.ShowHighLowPrices ? this.HighPriceHeaderTop + this.HeaderHeight : this.HighPriceHeaderTop;
                this.DepthHeight = this.ClientRect.Height - this.MonthHeaderHeight - (opts.ShowNetChange ? this.HeaderHeight : 0.0f) - (opts.ShowHighLowPrices ? 2 * this.HeaderHeight : 0.0f) - (opts.ShowMarketMode ? this.HeaderHeight : 0.0f) - (opts.ShowTTV ? this.HeaderHeight : 0.0f);
                this.DepthHeight = System.Math.Max(50f, this.DepthHeight);
                this.LowPriceHeaderTop = this.DepthTop + this.DepthHeight;
                this.ModeHeaderTop = opts.ShowHighLowPrices ? this.LowPriceHeaderTop + this.HeaderHeight : this.LowPriceHeaderTop;
                this.TTVHeaderTop = opts.ShowMarketMode ? this.ModeHeaderTop + this.HeaderHeight : this.ModeHeaderTop;
                // The display rect covers only the depth area, to the right of the price header
                // column.
                this.DisplayRect = new System.Drawing.RectangleF(this.ClientRect.X + this.PriceHeaderWidth, this.DepthTop, this.ClientRect.Width - this.PriceHeaderWidth, this.DepthHeight);
            }
        }
    }
    /// <summary>
    /// Every setter calls Refresh on the owning MiniMarket, even when the value is unchanged. By
    /// default high/low prices, TTV and net change are shown, while market mode and the mini trade
    /// history are not.
    /// </summary>
    public class ViewOptions
    {
        private DALLEDEX.T4Controls.MiniMarket.MiniMarket mMMkt;
        private bool mShowHighLowPrices = true;
        private bool mShowMarketMode = false;
        private bool mShowTTV = true;
        private bool mShowMiniTradeHistory = false;
        private bool mShowNetChange = true;

        internal ViewOptions(DALLEDEX.T4Controls.MiniMarket.MiniMarket mkt)
        {
            this.mMMkt = mkt;
        }

        public bool ShowHighLowPrices
        {
            get
            {
                return this.mShowHighLowPrices;
            }
            set
            {
                this.mShowHighLowPrices = value;
                this.mMMkt.Refresh();
            }
        }

        public bool ShowMarketMode
        {
            get
            {
                return this.mShowMarketMode;
            }
            set
            {
                this.mShowMarketMode = value;
                this.mMMkt.Refresh();
            }
        }

        public bool ShowTTV
        {
            get
            {
                return this.mShowTTV;
            }
            set
            {
                this.mShowTTV = value;
                this.mMMkt.Refresh();
            }
        }

        public bool ShowMiniTradeHistory
        {
            get
            {
                return this.mShowMiniTradeHistory;
            }
            set
            {
                this.mShowMiniTradeHistory = value;
                this.mMMkt.Refresh();
            }
        }

        public bool ShowNetChange
        {
            get
            {
                return this.mShowNetChange;
            }
            set
            {
                this.mShowNetChange = value;
                this.mMMkt.Refresh();
            }
        }
    }
}
