/*
 * Holds the border styles for the four sides of a cell. Borders keeps one BorderStyle per side,
 * set one at a time or through Set with a combination of BorderSide flags. BorderStyle describes
 * width, color and dash style and builds the Pen used to draw a side. A side counts as having no
 * border when its style is empty, which a negative width marks.
 */
using System;
using System.Drawing;

using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Matrix
{
	public class Borders
	{
		/// <summary>
		/// Every side starts as the shared Empty instance, so a new Borders reports all sides
		/// empty.
		/// </summary>
		private BorderStyle mTop = BorderStyle.Empty;
		private BorderStyle mBottom = BorderStyle.Empty;
		private BorderStyle mLeft = BorderStyle.Empty;
		private BorderStyle mRight = BorderStyle.Empty;

		public Borders()
		{
		}

		public BorderStyle Top
		{
			get { return mTop; }
			set { mTop = value; }
		}
		public BorderStyle Bottom
		{
			get { return mBottom; }
			set { mBottom = value; }
		}

		public BorderStyle Left
		{
			get { return mLeft; }
			set { mLeft = value; }
		}

		public BorderStyle Right
		{
			get { return mRight; }
			set { mRight = value; }
		}

		/// <summary>
		/// Each flag present in sides is applied, so Top | Left sets two sides and leaves the other
		/// two unchanged.
		/// </summary>
		public void Set(BorderStyle style, BorderSide sides)
		{
			if ((sides & BorderSide.Top) == BorderSide.Top) mTop = style;
			if ((sides & BorderSide.Bottom) == BorderSide.Bottom) mBottom = style;
			if ((sides & BorderSide.Left) == BorderSide.Left) mLeft = style;
			if ((sides & BorderSide.Right) == BorderSide.Right) mRight = style;
		}

	}

	public class BorderStyle
	{
		public static readonly BorderStyle Empty;
		public static readonly BorderStyle Light;
		public static readonly BorderStyle Normal;
		public static readonly BorderStyle Thick;

		private readonly int mWidth;
		/// <summary>
		/// Color is settable even on the shared static styles, so changing Light.Color changes it
		/// for every Borders that holds Light.
		/// </summary>
		private System.Drawing.Color mColor;
		private readonly System.Drawing.Drawing2D.DashStyle mDashStyle;

		static BorderStyle()
		{
			Empty = new BorderStyle();
			Light = new BorderStyle(1, System.Drawing.Color.LightGray);
			Normal = new BorderStyle(1);
			Thick = new BorderStyle(2);
		}

		public BorderStyle(int width, Color color, System.Drawing.Drawing2D.DashStyle style)
		{
			this.mWidth = width;
			this.mColor = color;
			this.mDashStyle = style;
		}

		public BorderStyle(int width, Color color) : this(width, color, System.Drawing.Drawing2D.DashStyle.Solid)
		{
		}

		public BorderStyle(int width) : this(width, Color.Black, System.Drawing.Drawing2D.DashStyle.Solid)
		{
		}

		private BorderStyle()
		{
			// A width of -1 is what makes IsEmpty true; the public constructors take any width, so
			// a width of 0 is not empty.
			this.mWidth = -1;
			this.mColor = Color.Black;
			this.mDashStyle = System.Drawing.Drawing2D.DashStyle.Solid;
		}

		public bool IsEmpty => mWidth < 0;

		public int Width => mWidth;

		public Color Color
		{
			get { return mColor; }
			set { mColor = value; }
		}

		public System.Drawing.Drawing2D.DashStyle DashStyle => mDashStyle;

		public Pen CreatePen()
		{
			// An empty style has width -1, which is clamped to 0 here so the Pen never gets a
			// negative width.
			return new Pen(mColor, Math.Max(0, mWidth)) { DashStyle = mDashStyle };
		}
	}

}
