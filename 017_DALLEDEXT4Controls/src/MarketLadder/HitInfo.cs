/*
 * Holds the result of a hit test on a LadderDisplay: the point, whether it fell in the column
 * header or the ladder, the price row with its vertical pixel range, and the column with its
 * horizontal range. Every field is set once in the internal constructor and never changes. Derived
 * members fall back to ColumnType.Undefined, an empty ID or Rectangle.Empty when the column is
 * null or either range is empty.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MarketLadder
{
    public class HitInfo
    {

        readonly LadderDisplay mLadder;
        readonly Point mPoint;
        readonly bool mInColumnHeader;
        readonly bool mInLadderDisplay;
        /// <summary>
        /// Nullable, so callers must check HasValue before using the price.
        /// </summary>
        readonly Price? mHitPrice;
        readonly Range<int> mHitPriceRng;
        readonly Column mHitColumn;
        readonly Range<int> mHitColumnRng;

        internal HitInfo(LadderDisplay ladder, Point point, bool incol, bool inladd, Price? hitprc, Range<int> prcrng, Column hitcol, Range<int> colrng)
        {
            mLadder = ladder;
            mPoint = point;
            mInColumnHeader = incol;
            mInLadderDisplay = inladd;
            mHitPrice = hitprc;
            mHitPriceRng = prcrng;
            mHitColumn = hitcol;
            mHitColumnRng = colrng;
        }

        public LadderDisplay Ladder => mLadder;

        public Point Point => mPoint;

        public bool InColumnHeader => mInColumnHeader;

        public bool InLadder => mInLadderDisplay;

        public Price? HitPrice => mHitPrice;

        public Range<int> PriceYRange => mHitPriceRng;

        internal Column Column => mHitColumn;

        /// <summary>
        /// Returns Undefined for a null column, so callers need no null check.
        /// </summary>
        public ColumnType ColumnType
        {
            get
            {
                if (mHitColumn != null)
                    return mHitColumn.ColumnType;
                else
                    return ColumnType.Undefined;
            }
        }

        public string ColumnID => mHitColumn != null ? mHitColumn.ID : "";

        public Range<int> ColumnXRange => mHitColumnRng;

        /// <summary>
        /// Builds the cell in the ladder's client coordinates. The left and top come from the two
        /// range starts, and the width and height come from Range.Diff of each range. It is empty
        /// when either range is empty.
        /// </summary>
        public Rectangle CellRect
        {
            get
            {
                if (!mHitColumnRng.IsEmpty && !mHitPriceRng.IsEmpty)
                    return new Rectangle(mHitColumnRng.Start, mHitPriceRng.Start, Range.Diff(mHitColumnRng), Range.Diff(mHitPriceRng));
                else
                    return Rectangle.Empty;
            }
        }

        /// <summary>
        /// Same cell as CellRect, but only the top-left corner is moved through
        /// mLadder.PointToScreen. The size stays the same.
        /// </summary>
        public Rectangle CellRectScreen
        {
            get
            {
                if (!mHitColumnRng.IsEmpty && !mHitPriceRng.IsEmpty)
                    return new Rectangle(mLadder.PointToScreen(new Point(mHitColumnRng.Start, mHitPriceRng.Start)), new Size(Range.Diff(mHitColumnRng), Range.Diff(mHitPriceRng)));
                else
                    return Rectangle.Empty;
            }
        }
    }
}
