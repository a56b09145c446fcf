using System;
using System.Collections.Generic;
using System.Drawing;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Layout
{
   /// <summary>
   /// A row of layout items.  
   ///
   /// A row has a height and width, so it can take up space.  It also allocates
   /// to its child objects the space they're supposed to have (but may get 
   /// rounding errors).  Since width and height are fixed, the children 
   /// shouldn't assume they are vertically aligned. 
   /// 
   /// </summary>
   internal class LayoutRow : ILayoutItem
   {
      /// <summary>
      /// Children in constructor order. Once the row resolves, every child is given the same
      /// height.
      /// </summary>
      private List<ILayoutItem> mItems = new List<ILayoutItem>();

      private int mWidth = 0;
      private int mHeight = 0;

      private bool mResolved = false;

      private RectangleF mBoundingRect = RectangleF.Empty;

      #region - construction -
      public LayoutRow(ILayoutItem[] items)
      {
         mItems.AddRange(items);

         // An empty row has nothing to size, so it starts resolved with width and height 0.
         // Resolve then returns at once.
         if(mItems.Count == 0)   // special case
            mResolved = true;
      }

      #endregion

      public IList<ILayoutItem> Items
      {
         get { return mItems; }
      }

      #region - ILayoutItem -
      /// <summary>
      /// Once resolved, the row always reports Fixed. Before that, any Dependent child makes the
      /// row Dependent. Otherwise the first child that is not Fixed sets the type. All-Fixed
      /// children, or none, give Fixed.
      /// </summary>
      public SizeType HSizeType
      {
         get
         {
            if(mResolved)
               return SizeType.Fixed;
            else
            {
               SizeType result = SizeType.Fixed;

               for (int i = 0; i < mItems.Count; i++)
               {
                  SizeType st = mItems[i].HSizeType;

                  if (st == SizeType.Dependent)
                     return SizeType.Dependent;

                  if(result == SizeType.Fixed)
                     result = st;
               }

               return result;
            }
         }
      }

      /// <summary>
      /// The row's width is always Fixed; it comes only from the extent passed to Resolve.
      /// </summary>
      public SizeType WSizeType
      {
         get { return SizeType.Fixed; }
      }

      public bool IsResolved
      {
         get { return mResolved; }
      }

      /// <summary>
      /// Resolve may be called repeatedly until the row resolves; after that it does nothing.
      /// </summary>
      public void Resolve(Extent e)
      {
         if(mResolved) // no-op
            return;

         // The width is rounded to whole pixels, e.g. 120.6 becomes 121. Without a width extent
         // the previous width is kept.
         if(e.WidthExtent.HasValue)
            mWidth = (int) Math.Round(e.WidthExtent.Value);

         // determine if this is resolvable.  if our hsize type is fixed,
         // it is resolvable.  if our hsize type is expand and there's a
         // height extent, it is resolvable.  Otherwise, it's not
         if(HSizeType == SizeType.Fixed)
         {
            for (int i = 0; i < mItems.Count; i++)
            {
               Extent childe = mItems[i].GetExtent();

               if (childe.HeightExtent.HasValue)
                  mHeight = Math.Max((int) Math.Round(childe.HeightExtent.Value), mHeight);
            }

            mResolved = true;
         }
         else if (HSizeType == SizeType.Expand)
         {
            // An Expand row with no height extent stays unresolved and keeps waiting for a later
            // Resolve call.
            if(e.HeightExtent.HasValue)
            {
               mHeight = (int) Math.Round(e.HeightExtent.Value);
               mResolved = true;
            }
         }

         // IF (still) not resolved, this cannot resolve children.
         // 
         // IF resolved, then it can resolve children as fixed height children
         if(mResolved) 
         {
            // Children get only a height, not a width, so each sizes its own width within the
            // shared row height.
            Extent adjustedextent = new Extent(null, mHeight);

            for (int i = 0; i < mItems.Count; i++)
            {
               mItems[i].Resolve(adjustedextent);
            }
         }        
      }

      /// <summary>
      /// While unresolved, the height is null so the caller can tell it is still open.
      /// </summary>
      public Extent GetExtent()
      {
         if(mResolved)
            return new Extent(mWidth, mHeight);
         else
            return new Extent(mWidth, null);
      }

      public RectangleF BoundingRect
      {
         get { return mBoundingRect; }
         set { mBoundingRect = value; }
      }
      #endregion
   }
}
