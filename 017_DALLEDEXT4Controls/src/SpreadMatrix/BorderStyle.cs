/*
 * Describes one kind of border line: a width, an optional color and a dash style, plus shared
 * presets. A negative width marks the Empty preset, and IsEmpty reports it. When no color was
 * given, Color reports black.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	/// <summary>
	/// This class represents a type of border to draw on MatrixItems
	/// </summary>
	internal class BorderStyle
	{
		/// <summary>
		/// Built by the private constructor, so its width is -1 and IsEmpty is true.
		/// </summary>
		public static readonly BorderStyle Empty = new BorderStyle();
		public static readonly BorderStyle Light = new BorderStyle(1, Color.LightGray);
		public static readonly BorderStyle Normal = new BorderStyle(1);
		public static readonly BorderStyle Thick = new BorderStyle(2);

		private readonly int mWidth;
		/// <summary>
		/// Nullable so the width-only constructor can leave the color unset; the Color property
		/// then falls back to black.
		/// </summary>
		private readonly Color? mColor;
		private readonly DashStyle mDashStyle;

		public BorderStyle(int width, Color color, DashStyle style)
		{
			this.mWidth = width;
			this.mColor = color;
			this.mDashStyle = style;
		}

		public BorderStyle(int width, Color color)
			: this(width, color, DashStyle.Solid)
		{
		}

		public BorderStyle(int width)
		{
			this.mWidth = width;
			this.mColor = null;
			this.mDashStyle = DashStyle.Solid;
		}

		private BorderStyle()
		{
			this.mWidth = -1;
			this.mDashStyle = DashStyle.Solid;
		}

		/// <summary>
		/// Only negative widths count as empty, so a width of 0 is not empty.
		/// </summary>
		public bool IsEmpty { get { return this.mWidth < 0; } }
		public int Width { get { return this.mWidth; } }
		public Color Color { get { return this.mColor ?? Color.Black; } }
		public DashStyle DashStyle { get { return this.mDashStyle; } }
	}
}
