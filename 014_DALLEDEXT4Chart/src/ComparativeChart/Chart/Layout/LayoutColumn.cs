#region Imports

using System;
using System.Collections.Generic;
using System.Drawing;

#endregion

namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Layout
{
	/// <summary>
	/// Stacks items that share one width. The column never sets its own height, and it resolves
	/// once.
	/// </summary>
	internal class LayoutColumn : ILayoutItem
	{
		#region Constructor

		public LayoutColumn(ILayoutItem[] items)
		{
			mItems.AddRange(items);
			// An empty column has nothing to wait for, so it counts as resolved at once, with a
			// width of 0.
			if (mItems.Count == 0)
			{
				mResolved = true;
			}
		}

		#endregion
		#region Public Properties

		public IList<ILayoutItem> Items
		{
			get
			{
				return mItems;
			}
		}

		/// <summary>
		/// Columns are always fixed height
		/// </summary>
		public SizeType HSizeType
		{
			get
			{
				return SizeType.Fixed;
			}
		}

		public SizeType WSizeType
		{
			get
			{
				if (mResolved)
				{
					return SizeType.Fixed;
				}

				SizeType ret = SizeType.Fixed;
				for (int i = 0; i < mItems.Count; i++)
				{
					SizeType hsi = mItems[i].WSizeType;
					if (hsi == SizeType.Dependent)
					{
						return SizeType.Dependent;	// immediate return for dependent
					}
					else if (ret == SizeType.Fixed)
					{
						// keep as is or take what we've got
						ret = hsi;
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
			get { return mResolved; }
		}

		#endregion
		#region LayoutItem Overrides

		public void Resolve(Extent e)
		{
			// Resolution happens once. Later extents, even larger ones, are ignored.
			if (mResolved)
			{
				// nothing to do here
				return;
			}
			// Take given height, then resolve
			if (e.HeightExtent != null)
			{
				mHeight = (int)Math.Round(e.HeightExtent.Value);
			}
			// A fixed column takes the widest item width it knows of. Items whose width is still
			// null add nothing.
			if (WSizeType == SizeType.Fixed)
			{
				// If our width is fixed, any dependent items should be able to resolve
				// at this point
				for (int i = 0; i < mItems.Count; i++)
				{
					Extent itemext = mItems[i].GetExtent();
					if (itemext.WidthExtent != null)
					{
						mWidth = Math.Max((int)Math.Round(itemext.WidthExtent.Value), mWidth);
					}
				}
				mResolved = true;
			}
			else if (WSizeType == SizeType.Expand && e.WidthExtent != null)
			{
				// Propagated width, if resolved here no further information is required
				mWidth = (int)Math.Round(e.WidthExtent.Value);
				mResolved = true;
			}
			if (mResolved)
			{
				// Fully resolved with proper minimum extents, propagate to items
				Extent layoutext = new Extent(mWidth, null);
				for (int i = 0; i < mItems.Count; i++)
				{
					mItems[i].Resolve(layoutext);
				}
			}
		}

		public Extent GetExtent()
		{
			if (mResolved)
			{
				return new Extent(mWidth, mHeight);
			}
			else
				return new Extent(null, mHeight);
		}

		public RectangleF BoundingRect
		{
			get { return mBoundingRect; }
			set { mBoundingRect = value; }
		}

		#endregion
		#region Private Data

		private List<ILayoutItem> mItems = new List<ILayoutItem>();
		private int mWidth = 0;
		private int mHeight = 0;
		private bool mResolved = false;
		private RectangleF mBoundingRect = RectangleF.Empty;

		#endregion
	}
}
