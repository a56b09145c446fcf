#region Imports

using System;
using System.Collections.Generic;
using System.Drawing;

#endregion

namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Layout
{
	/// <summary>
	/// Lays out items in rows, which set heights, and columns, which set widths. Resolution can
	/// need more than one pass before FinalizeLayout places rectangles.
	/// </summary>
	internal class GridLayout : ILayoutItem
	{
		#region Constructor

		public GridLayout(int margin, int spacing)
		{
			mMargin = margin;
			mSpacing = spacing;
		}

		#endregion

		#region Construction

		public void AddRow(params ILayoutItem[] items)
		{
			mRows.Add(new LayoutRow(items));
		}

		public void AddColumn(params ILayoutItem[] items)
		{
			mCols.Add(new LayoutColumn(items));
		}

		#endregion

		#region Layout Resolution

		public void ResolveLayout(Rectangle boundingrect)
		{
			// A second pass lets items that resolved from their neighbours in the first pass pass
			// on their sizes.
			Resolve(new Extent(boundingrect.Width, boundingrect.Height));
			if (!IsResolved) Resolve(new Extent(boundingrect.Width, boundingrect.Height));
			if (IsResolved) FinalizeLayout(boundingrect);
		}

		public void FinalizeLayout(Rectangle boundingrect)
		{
			if (!IsResolved)
			{
				Tracing.ErrorTrace("GridLayout.FinalizeLayout(), Layout is not resolved.");
			}
			else
			{
				mBoundingRect = boundingrect;
				// Adjust row bounding rectangles according to optimal height
				float y = mBoundingRect.Top;
				float x = mBoundingRect.X;
				// Rows are stacked top-down and set only Y and Height. The column pass then sets
				// only X and Width, so an item in both a row and a column gets its full rectangle.
				for (int r = 0; r < mRows.Count; r++)
				{
					// Casting to int truncates, so fractional row heights lose pixels and the rows
					// may not fill the rectangle.
					int h = (int)mRows[r].GetExtent().HeightExtent;
					foreach (ILayoutItem item in mRows[r].Items)
					{
						RectangleF rect = item.BoundingRect;
						rect = new RectangleF(rect.X, y, rect.Width, h);
						item.BoundingRect = rect;
					}
					y += h;
				}
				// Adjust column bounding rects accordingly
				for (int c = 0; c < mCols.Count; c++)
				{
					int w = (int)mCols[c].GetExtent().WidthExtent;
					foreach (ILayoutItem item in mCols[c].Items)
					{
						RectangleF rect = item.BoundingRect;
						rect = new RectangleF(x, rect.Y, w, rect.Height);
						item.BoundingRect = rect;
					}
					x += w;
				}
			}
		}

		public void Dump()
		{
			Tracing.InfoTrace("GridLayout.Dump()...");
			for (int r = 0; r < mRows.Count; r++)
			{
				Extent e = mRows[r].GetExtent();
				Tracing.InfoTrace("  Row: {0}  {1}", r, e);
			}
			for (int c = 0; c < mCols.Count; c++)
			{
				Extent e = mCols[c].GetExtent();
				Tracing.InfoTrace("  Col: {0}  {1}", c, e);
			}
		}

		#endregion

		#region Private Data

		private int mMargin;
		private int mSpacing;
		private int mHeight = 0;
		private int mWidth = 0;
		private bool mHasHeight = false;
		private bool mHasWidth = false;

		private List<LayoutRow> mRows = new List<LayoutRow>();
		private List<LayoutColumn> mCols = new List<LayoutColumn>();
		private RectangleF mBoundingRect = RectangleF.Empty;
		#endregion

		#region Resolution Helpers

		/// <summary>
		/// Determines whether this layout item is fixed, dependent or expandable vertically.
		/// </summary>
		public SizeType HSizeType
		{
			// Any Dependent row makes the grid Dependent. Otherwise the first row that is not
			// Fixed sets the result.
			get
			{
				if (mHasHeight)
				{
					// Optimal height - fixed vertical size
					return SizeType.Fixed;
				}

				SizeType ret = SizeType.Fixed;
				for (int r = 0; r < mRows.Count; r++)
				{
					SizeType hsr = mRows[r].HSizeType;
					if (hsr == SizeType.Dependent)
					{
						return SizeType.Dependent;	// immediate return for dependent
					}
					else if(ret == SizeType.Fixed)
					{
						// keep as is or take what we've got
						ret = hsr;
					}
				}
				return ret;
			}
		}

		/// <summary>
		/// Determines whether this layout item is fixed, dependent or expandable horizontally.
		/// </summary>
		public SizeType WSizeType
		{
			get
			{
				if (mHasWidth)
				{
					// Optimal width - fixed horizontal size
					return SizeType.Fixed;
				}
				
				SizeType ret = SizeType.Fixed;
				for (int c = 0; c < mCols.Count; c++)
				{
					SizeType hsc = mCols[c].WSizeType;
					if (hsc == SizeType.Dependent)
					{
						return SizeType.Dependent;	// immediate return for dependent
					}
					else if (ret == SizeType.Fixed)
					{
						// keep as is or take what we've got
						ret = hsc;
					}
				}
				return ret;
			}
		}
	
		/// <summary>
		/// True if the layout has been completely resolved and has a non-negative extent.
		/// </summary>
		public bool IsResolved
		{
			get
			{
				// Requires both width and height to resolve correctly
				if (!mHasWidth || !mHasHeight)
				{
					return false;
				}

				for (int r = 0; r < mRows.Count; r++)
				{
					if (!mRows[r].IsResolved)
					{
						return false;	// need another pass to resolve
					}
				}
				for (int c = 0; c < mCols.Count; c++)
				{
					if (!mCols[c].IsResolved)
					{
						return false;	// need another pass to resolve
					}
				}
				return true;
			}
		}
		
		/// <summary>
		/// Provides given extent(s) to the layout for resolving size, then 
		/// resolves the layout based on any given size attributes and fills
		/// in missing ones.
		/// </summary>
		public void Resolve(Extent e)
		{
			// A null side keeps any size given in an earlier pass.
			if (e.WidthExtent != null)
			{
				mWidth = (int)Math.Round(e.WidthExtent.Value);
				mHasWidth = true;
			}
			if (e.HeightExtent != null)
			{
				mHeight = (int)Math.Round(e.HeightExtent.Value);
				mHasHeight = true;
			}
			Extent rowextent, colextent;
			SizeType rowsize = SizeType.Fixed;
			SizeType colsize = SizeType.Fixed;
			List<LayoutRow> xtendrows = new List<LayoutRow>();
			List<LayoutColumn> xtendcols = new List<LayoutColumn>();
			int fixedheights = 0;
			int fixedwidths = 0;
			if (mHasWidth)
			{
				rowextent = new Extent(mWidth, null);
			}
			else
			{
				rowextent = new Extent(null, null);
			}
			// Rows get the known width and report their heights. Fixed heights are summed so the
			// leftover height can be shared among Expand rows.
			for (int r = 0; r < mRows.Count; r++)
			{
				mRows[r].Resolve(rowextent);
				rowsize = ResolveSizeType(rowsize, mRows[r].HSizeType);
				if (mRows[r].HSizeType == SizeType.Expand)
				{
					xtendrows.Add(mRows[r]);
				}
				else if (mRows[r].HSizeType == SizeType.Fixed)
				{
					Extent fixedRowExtent = mRows[r].GetExtent();
					if (fixedRowExtent.HeightExtent != null)
					{
						fixedheights += (int)Math.Round(fixedRowExtent.HeightExtent.Value);
					}
				}
			}
			if (mHasHeight)
			{
				colextent = new Extent(null, mHeight);
			}
			else
			{
				colextent = new Extent(null, null);
			}
			for (int c = 0; c < mCols.Count; c++)
			{
				mCols[c].Resolve(colextent);
				colsize = ResolveSizeType(colsize, mCols[c].WSizeType);
				if (mCols[c].WSizeType == SizeType.Expand)
				{
					xtendcols.Add(mCols[c]);
				}
				else if (mCols[c].WSizeType == SizeType.Fixed)
				{
					Extent fixedColExtent = mCols[c].GetExtent();
					if (fixedColExtent.WidthExtent != null)
					{
						fixedwidths += (int)Math.Round(fixedColExtent.WidthExtent.Value);
					}
				}
			}
			// Shares the remaining height equally. Example: a height of 400 with 100 fixed and 2
			// expand rows gives 150 each. Without a known height, expand rows stay unresolved.
			if (mHasHeight && rowsize == SizeType.Expand && xtendrows.Count > 0)
			{
				float ypart = (float)(mHeight - fixedheights) / (float)xtendrows.Count;
				Extent xtendExtent;
				if (mHasWidth)
				{
					xtendExtent = new Extent(mWidth, ypart);
				}
				else
				{
					xtendExtent = new Extent(null, ypart);
				}
				for (int rower = 0; rower < xtendrows.Count; rower++)
				{
					xtendrows[rower].Resolve(xtendExtent);
				}
			}
			// The same equal split applied to columns, using the width.
			if (mHasWidth && colsize == SizeType.Expand && xtendcols.Count > 0)
			{
				float xpart = (float)(mWidth - fixedwidths) / (float)xtendcols.Count;
				Extent xtendExtent;
				if (mHasHeight)
				{
					xtendExtent = new Extent(xpart, mHeight);
				}
				else
				{
					xtendExtent = new Extent(xpart, null);
				}
				for (int coler = 0; coler < xtendcols.Count; coler++)
				{
					xtendcols[coler].Resolve(xtendExtent);
				}
			}
		}

		/// <summary>
		/// Retrieves the extent of this item even if it is only partially resolved,
		/// returns negative current extent if it isn't resolved at all yet.
		/// </summary>
		public Extent GetExtent()
		{
			if (mHasWidth && mHasHeight)
			{
				return new Extent(mWidth, mHeight);
			}
			else if (mHasWidth)
			{
				return new Extent(mWidth, null);
			}
			else if (mHasHeight)
			{
				return new Extent(null, mHeight);
			}
			else
			{
				return new Extent();
			}
		}

		public RectangleF BoundingRect
		{
			get { return mBoundingRect; }
			set { mBoundingRect = value; }
		}

		#endregion

		#region Private Helpers

		/// <summary>
		/// Dependent first, then expand, then fixed.
		/// </summary>
		private SizeType ResolveSizeType(SizeType a, SizeType b)
		{
			// Precedence is Dependent, then Expand, then Fixed, so one dependent child makes the
			// whole group dependent.
			if (a == SizeType.Dependent || b == SizeType.Dependent)
			{
				return SizeType.Dependent;
			}
			else if (a == SizeType.Expand || b == SizeType.Expand)
			{
				return SizeType.Expand;
			}
			else
			{
				return SizeType.Fixed;
			}
		}

		#endregion
	}
}
