/*
 * Base for each cell item in the matrix. It records the item's anchor row and column, spans, style
 * and borders, and gives subclasses shared helpers for painting, hit testing and change
 * signalling. Subclasses register hit regions while painting, and GetHitType later matches mouse
 * points against them. They raise Updated through OnUpdated when displayed data changes, and mark
 * layout-affecting changes with OnItemContentsChanged, which a caller polls through
 * GetContentsChanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	internal abstract class MatrixItem
	{
		public IMatrixGridController Owner { get; private set; }
		public MatrixItem(IMatrixGridController owner, int row, int col)
		{
			Owner = owner;
			mRow = row;
			mColumn = col;
		}

		public event EventHandler Updated;

		public int Row { get { return mRow; } }
		private int mRow;

		public int RowSpan
		{
			get { return mRowSpan; }
			set
			{
				mRowSpan = value;
			}
		}
		private int mRowSpan = 1;

		public int Column { get { return mColumn; } }
		private int mColumn;

		public int ColumnSpan
		{
			get { return mColSpan; }
			set
			{
				mColSpan = value;
			}
		}
		private int mColSpan = 1;

		public Style Style { get { return mStyle; } }
		private Style mStyle = new Style();

		public Borders Borders { get { return mBorders; } }
		private Borders mBorders = new Borders();

		protected class HitRegion
		{
			public readonly MatrixHitType HitType;
			public readonly Rectangle Rectangle;

			public HitRegion(Rectangle rect, MatrixHitType typ)
			{
				this.Rectangle = rect;
				this.HitType = typ;
			}
		}

		// item contents were modified - indicates that the hit regions have been invalidated
		private bool mContentsChanged = true;
		/// <summary>
		/// Returns the flag and optionally clears it. Because it starts true, the first poll
		/// reports a change; later polls report true only after OnItemContentsChanged.
		/// </summary>
		public bool GetContentsChanged(bool reset)
		{
			bool val = mContentsChanged;

			if (reset)
			{
				mContentsChanged = false;
			}

			return val;
		}

		public override string ToString()
		{
			return Text;
		}

		public virtual string Text
		{
			get { return ""; }
			set { }
		}

		private List<HitRegion> mRegions = new List<HitRegion>();

		/// <summary>
		/// Regions are checked in registration order and the first one containing the point wins;
		/// with no match, bounds is Empty and None is returned.
		/// </summary>
		public virtual MatrixHitType GetHitType(int x, int y, out Rectangle bounds)
		{
			foreach (HitRegion reg in mRegions)
			{
				if (reg.Rectangle.Contains(x, y))
				{
					bounds = reg.Rectangle;
					return reg.HitType;
				}
			}

			bounds = Rectangle.Empty;

			return MatrixHitType.None;
		}

		public abstract double? Value { get; }

		/// <summary>
		/// Subclasses lock on this in their data-update handlers while they replace the cached
		/// values.
		/// </summary>
		public readonly object SyncLock = new object();


		public virtual void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			// Matrix items will usually not set a specific background color
			// so we have to "fix" that almost right away.
			//

			e.Style.Merge(mStyle);
			// Runs after the merge, so the theme's grid background overrides any back color in the
			// item's own style.
			e.Style.BackColor = APIPlus.Theme.Instance.Styles.GridDisplay.BackColor;
		}

		public virtual void OnCustomizeDisplayText(CustomFormatTextEventArgs e)
		{
		}

		public virtual void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
		}

		protected void OnUpdated()
		{
			if (Updated != null)
			{
				try
				{
					// Handler exceptions are traced and swallowed so a failing subscriber cannot
					// break the data-update handler that raised the event.
					Updated.Invoke(this, EventArgs.Empty);
				}
				catch (Exception e)
				{
					Tracing.ErrorTrace("MatrixItem.OnUpdated(), Event handler raised an unhandled exception: {0}", e);
				}
			}
		}


		protected void PaintCellBorders(Graphics g, GraphicsCache gc, Rectangle boundRect)
		{
			try
			{
				// Left border transitions right
				// Right border transitions left
				// Top border transitions down
				// Bottom border transitions up
				//

				if (!mBorders.Left.IsEmpty)
				{
					// Each side draws only when its border is non-empty, along that edge of the
					// bounds, with its own color, width and dash style.
					Pen p = gc.GetPen(mBorders.Left.Color, mBorders.Left.Width, mBorders.Left.DashStyle);
					g.DrawLine(p, boundRect.Left, boundRect.Top, boundRect.Left, boundRect.Bottom);
				}

				if (!mBorders.Right.IsEmpty)
				{
					Pen p = gc.GetPen(mBorders.Right.Color, mBorders.Right.Width, mBorders.Right.DashStyle);
					g.DrawLine(p, boundRect.Right, boundRect.Top, boundRect.Right, boundRect.Bottom);
				}

				if (!mBorders.Top.IsEmpty)
				{
					Pen p = gc.GetPen(mBorders.Top.Color, mBorders.Top.Width, mBorders.Top.DashStyle);
					g.DrawLine(p, boundRect.Left, boundRect.Top, boundRect.Right, boundRect.Top);
				}

				if (!mBorders.Bottom.IsEmpty)
				{
					Pen p = gc.GetPen(mBorders.Bottom.Color, mBorders.Bottom.Width, mBorders.Bottom.DashStyle);
					g.DrawLine(p, boundRect.Left, boundRect.Bottom, boundRect.Right, boundRect.Bottom);
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("MatrixItem.PaintCellBorders(), Error: {0}", ex);
			}
		}


		protected void ClearHitRegions()
		{
			mRegions.Clear();
		}

		protected void RegisterHitRegion(HitRegion reg)
		{
			mRegions.Add(reg);
		}

		protected IList<HitRegion> HitRegions
		{
			get { return mRegions.AsReadOnly(); }
		}

		protected void OnItemContentsChanged()
		{
			mContentsChanged = true;
		}

		protected StringFormat GetDefaultStringFormat(GraphicsCache gc)
		{
			// The format is fetched from the cache under one shared key and adjusted on each call:
			// centred both ways, with no trimming or wrapping.
			StringFormat fmt = gc.GetStringFormat("MatrixItem", StringFormat.GenericTypographic);
			fmt.Trimming = StringTrimming.None;
			fmt.Alignment = StringAlignment.Center;
			fmt.LineAlignment = StringAlignment.Center;
			fmt.FormatFlags |= StringFormatFlags.NoWrap;

			return fmt;
		}

		protected Color GetHighlightedColor(Color c)
		{
			float brightness = c.GetBrightness();

			// Shifts brightness by a quarter toward the middle, so 0.8 becomes 0.55 and 0.3 also
			// becomes 0.55. Exactly 0.5 is not above the threshold, so it rises to 0.75.
			if (brightness > .5f)
			{
				return c.SetBrightness(brightness - .25f);
			}
			else
			{
				return c.SetBrightness(brightness + .25f);
			}
		}
	}
}
