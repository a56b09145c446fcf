/*
 * Tracks rectangular areas in pixel coordinates. RectRegion grows one bounding rectangle to cover
 * every point and rectangle passed to Expand. RectRegions keeps a list instead: each new rectangle
 * is folded into the first stored one that passes the separation test, and is otherwise appended.
 * In both classes SetClipRect must be called before Expand to have any effect. The default empty
 * clip rectangle turns clipping off, and a set one limits points and rectangles to its area.
 */
#region Namespace Imports

using System.Drawing;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;

#endregion // Namespace Imports

namespace DALLEDEX.T4Controls.MarketLadder
{
    #region class RectRegion

    /// <summary>This class keeps track of a single rectangular region as an expanding rectangle.</summary>
    internal sealed class RectRegion
    {
        /// <summary>
        /// Horizontal and vertical extents, each empty until the first Expand; the Rectangle
        /// property stays empty until both have a value.
        /// </summary>
        private Range<int> mHRange = Range<int>.Empty;
        private Range<int> mVRange = Range<int>.Empty;
        private Rectangle mClipRect = Rectangle.Empty;

        public RectRegion()
        {
        }

        public void SetClipRect(Rectangle cliprect) 
        { 
            mClipRect = cliprect;
        }

        public void Expand(Point pt)
        {
            // With a clip rectangle set, points outside it are dropped instead of stretching the
            // region.
            if (mClipRect.IsEmpty || mClipRect.Contains(pt))
            {
                mHRange = mHRange.Expanded(pt.X);
                mVRange = mVRange.Expanded(pt.Y);
            }
        }

        public void Expand(Rectangle rect)
        {
            // Rectangle is a struct, so Intersect trims only this local copy and leaves the
            // caller's rectangle unchanged.
            if (!mClipRect.IsEmpty) {rect.Intersect(mClipRect);}
            mHRange = mHRange.Expanded(rect.Left); mHRange = mHRange.Expanded(rect.Right);
            mVRange = mVRange.Expanded(rect.Top); mVRange = mVRange.Expanded(rect.Bottom);
        }

        public Rectangle Rectangle
        {
            get
            {
                // The range ends become left, top, right and bottom, in that order.
                if (mHRange.IsEmpty || mVRange.IsEmpty)
                    return Rectangle.Empty;
                else
                    return Rectangle.FromLTRB(mHRange.Start, mVRange.Start, mHRange.End, mVRange.End);
            }
        }
    }
    #endregion

    #region class RectRegions

    /// <summary>This class keeps track of multiple rectangular regions which can either be discrete or merge with each other</summary>
    internal sealed class RectRegions
    {
        public const int MergeSensitivity = 0; // 0 to merge only overlapping regions. 1 to merge regions separated by up to one pixel. 2 or more not presently used.
        private List<Rectangle> mRects = new List<Rectangle>();
        private Rectangle mClipRect = Rectangle.Empty;

        public RectRegions()
        {
        }

        public void SetClipRect(Rectangle cliprect)
        {
            mClipRect = cliprect;
        }

        public void Expand(Rectangle rect)
        {
            if (rect.IsEmpty) return;
            if (!mClipRect.IsEmpty) {rect.Intersect(mClipRect);}
            // Only the first stored rectangle that passes the test absorbs the new one. The
            // enlarged result is not compared again with the others, so stored rectangles may
            // overlap afterwards.
            for (int c = 0; c < mRects.Count; c++)
            {
                var r = mRects[c];
                if (Range.Separation(Range.Of(r.Left, r.Right), Range.Of(rect.Left, rect.Right)) < MergeSensitivity &&
                    Range.Separation(Range.Of(r.Top, r.Bottom), Range.Of(rect.Top, rect.Bottom)) < MergeSensitivity)
                {
                    rect = Rectangle.Union(r,rect);
                    mRects[c] = rect;
                    return;
                }
            }
            mRects.Add(rect);
        }

        /// <summary>
        /// This is the live list, not a copy, so changes made through it change the tracked
        /// regions.
        /// </summary>
        public List<Rectangle> Rectangles
        {
            get {return mRects;}
        }
    }
    #endregion
}
