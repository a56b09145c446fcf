/*
 * Carries what a handler needs to custom-paint one header cell. The control, header, Graphics,
 * bounds and market are fixed at construction, while the handler can change the caption, colors
 * and Handled. The three Draw methods read the current property values, so a handler that edits
 * Caption or BackgroundColor before calling them paints the edited values. Each Draw call paints
 * one layer, so calling them in the order background, border, contents keeps the text on top.
 */
using System.Drawing;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.Util;
using DisposableCollection = DALLEDEX.T4Chart.DisposableCollection;

namespace DALLEDEX.T4Controls.MiniMarket
{
    /// <summary>
    /// Passed to cell header if a custom paint is required.
    /// </summary>
    public class CustomPaintHeaderEventArgs
    {
        MiniMarket mMiniMarket;
        Header mHeader;
        Graphics mGraphics;
        RectangleF mBoundingRect;
        string mCaption;
        Color mBkgColor, mFgColor;
        Market mMarket;
        /// <summary>
        /// Starts false and changes only through the Handled setter.
        /// </summary>
        bool mHandled = false;

        internal CustomPaintHeaderEventArgs(MiniMarket mm, Header hdr, Graphics g, RectangleF boundrect, string caption, Color bkgcolor, Color fgcolor, Market mkt)
        {
            mMiniMarket = mm;
            mHeader = hdr;
            mGraphics = g;
            mBoundingRect = boundrect;
            mCaption = caption;
            mBkgColor = bkgcolor;
            mFgColor = fgcolor;
            mMarket = mkt;
        }

        public Market Market
        {
            get
            {
                return mMarket;
            }
        }


        public Header Header
        {
            get { return mHeader; }
        }

		public Graphics Graphics
		{
			get {return mGraphics;}
		}

		public RectangleF BoundRect
		{
			get {return mBoundingRect;}
		}

		public string Caption
		{
			get {return mCaption;}
			set {mCaption = value;}
		}

		public Color BackgroundColor
		{
			get {return mBkgColor;}
			set {mBkgColor = value;}
		}

		public Color ForegroundColor
		{
			get{return mFgColor;}
			set {mFgColor = value;}
		}

		public bool Handled
		{
			get{return mHandled;}
			set{mHandled = value;}
		}

		/// <summary>
		/// Fills the whole bounding rectangle with the current BackgroundColor, including any value
		/// the handler set.
		/// </summary>
		public void DrawBackground()
		{
            using (DisposableCollection disp = new DisposableCollection())
            {
                Brush cellbrush = new SolidBrush(mBkgColor);
                disp.Add(cellbrush);
                mGraphics.FillRectangle(cellbrush, mBoundingRect);
            }

		}

		/// <summary>
		/// Outlines the bounds with the shared theme border color from DisplayProperties rather
		/// than with this event's colors.
		/// </summary>
		public void DrawBorder()
		{
            using (DisposableCollection disp = new DisposableCollection())
            {
                Pen pen = new Pen(DisplayProperties.Instance.CellBorderColor);

                disp.Add(pen);

				mGraphics.DrawRectangle(pen, mBoundingRect.X, mBoundingRect.Y,
					mBoundingRect.Width, mBoundingRect.Height);
			}
		}

		/// <summary>
		/// Draws Caption on one line, centered both ways, in the shared display font. Wrapping is
		/// off and trimming is None, so a caption wider than the bounds is not shortened with an
		/// ellipsis.
		/// </summary>
		public void DrawContents()
		{
            using (DisposableCollection disp = new DisposableCollection())
            {
                StringFormat fmt = new StringFormat(StringFormat.GenericTypographic);
                fmt.Trimming = StringTrimming.None;
                fmt.Alignment = StringAlignment.Center;
                fmt.LineAlignment = StringAlignment.Center;
                fmt.FormatFlags |= StringFormatFlags.NoWrap;

                disp.Add(fmt);
                Brush textbrush = new SolidBrush(mFgColor);

                mGraphics.DrawString(mCaption, DisplayProperties.Instance.DisplayFont, textbrush, mBoundingRect, fmt);
            }
		}
	}
}
