/*
 * Pairs an anchor string with a screen rectangle, so a caller can test whether a point, such as a
 * mouse position, falls inside that region.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Chart.TextRendering
{
    class AnchorRegion
    {
        private string mAnchor;
        private Rectangle mRegion;

        public AnchorRegion(string anchor, Rectangle region)
        {
            mAnchor = anchor;
            mRegion = region;
        }

        public string Anchor
        {
            get { return mAnchor; }
        }

        public Rectangle Region
        {
            get { return mRegion; }
        }

        public bool Hit(Point pt)
        {
            return mRegion.Contains(pt);
        }
    }
}
