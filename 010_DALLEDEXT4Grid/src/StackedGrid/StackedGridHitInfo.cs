/*
 * Describes what lies under a point in the stacked grid: the kind of element hit, its bounds, its
 * level, the internal row with a public view-row wrapper, and the column. Equality and hashing
 * match rows by address and ID rather than by object, so results from separate hit tests can be
 * compared. ViewRow and HitPoint take no part in that comparison. Empty stands for a hit on
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using DALLEDEX.T4Grid.StackedGrid.DataModel;


namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridHitInfo : IEquatable<StackedGridHitInfo>
    {

        #region Constructors

        internal StackedGridHitInfo(HitType hit, Rectangle bounds, int level, StackedGridRow row, StackedGridColumn column, StackedGridView view)
        {
            Hit = hit;
            BoundingRect = bounds;
            Level = level;
            Row = row;

            // ViewRow stays null when no row is given, as for Empty.
            if (row != null)
            {
                // Each hit gets a new wrapper, which is why Equals compares the Row data instead
                // of ViewRow.
                this.ViewRow = new StackedGridViewRow(row, view);
            }

            Column = column;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Built in the static constructor with HitType.None, empty bounds, level 0 and no row,
        /// column or view. The null view is never touched because the row is null.
        /// </summary>
        public static StackedGridHitInfo Empty;

        static StackedGridHitInfo()
        {
            Empty = new StackedGridHitInfo(HitType.None, Rectangle.Empty, 0, null, null, null);
        }

        public HitType Hit
        {
            get;
            private set;
        }

        public Rectangle BoundingRect
        {
            get;
            private set;
        }

        public int Level
        {
            get;
            private set;
        }

        internal StackedGridRow Row
        {
            get;
            private set;
        }

        public StackedGridViewRow ViewRow
        {
            get;
            private set;
        }


        public StackedGridColumn Column
        {
            get;
            private set;
        }

        /// <summary>
        /// Settable after construction and starts as Point.Empty; it is not part of Equals or
        /// GetHashCode.
        /// </summary>
        public Point HitPoint
        {
            get;
            set;
        } = Point.Empty;

        #endregion

        #region Public Methods

        public override string ToString()
        {
            return $"Hit: {Hit}, Rect: {BoundingRect}, Level: {Level}, Row: {Row}, Column: {Column}";
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as StackedGridHitInfo);
        }

        public bool Equals(StackedGridHitInfo other)
        {
            // The check other != null goes through the overloaded operator, which uses
            // EqualityComparer.Default; that comparer checks for null itself before calling back
            // into Equals, so there is no loop. Two hits without rows are compared on the other
            // fields alone, and a hit with a row never equals one without.
            return other != null &&
                   Hit == other.Hit &&
                   EqualityComparer<Rectangle>.Default.Equals(BoundingRect, other.BoundingRect) &&
                   Level == other.Level &&
                   EqualityComparer<StackedGridColumn>.Default.Equals(Column, other.Column) &&
                   (Row == null ? other.Row == null :
                   other.Row != null &&
                   EqualityComparer<RowAddress>.Default.Equals(Row.RowAddress, other.Row.RowAddress) &&
                   EqualityComparer<object>.Default.Equals(Row.RowID, other.Row.RowID));
        }

        /// <summary>
        /// Hashes the same fields that Equals compares, with a missing row adding 0 for both
        /// address and ID, so equal hits always hash equal.
        /// </summary>
        public override int GetHashCode()
        {
            int hashCode = -250151777;
            hashCode = hashCode * -1521134295 + Hit.GetHashCode();
            hashCode = hashCode * -1521134295 + EqualityComparer<Rectangle>.Default.GetHashCode(BoundingRect);
            hashCode = hashCode * -1521134295 + Level.GetHashCode();
            hashCode = hashCode * -1521134295 + EqualityComparer<StackedGridColumn>.Default.GetHashCode(Column);
            hashCode = hashCode * -1521134295 + (Row == null ? 0 : EqualityComparer<RowAddress>.Default.GetHashCode(Row.RowAddress));
            hashCode = hashCode * -1521134295 + (Row == null ? 0 : EqualityComparer<object>.Default.GetHashCode(Row.RowID));
            return hashCode;
        }

        /// <summary>
        /// EqualityComparer.Default treats two nulls as equal and a single null as unequal, and
        /// calls Equals only when both are set.
        /// </summary>
        public static bool operator ==(StackedGridHitInfo info1, StackedGridHitInfo info2)
        {
            return EqualityComparer<StackedGridHitInfo>.Default.Equals(info1, info2);
        }

        public static bool operator !=(StackedGridHitInfo info1, StackedGridHitInfo info2)
        {
            return !(info1 == info2);
        }

        public enum HitType
        {
            None,
            ColumnHeaderCell,
            ColumHeaderGutterSegment,
            RowExpandCollapseGlyph,
            RowCell,
            /// <summary>
            /// Row, Cell and Item are aliases with the same value as RowCell. A switch can use only
            /// one of them as a case, and comparisons treat them as identical.
            /// </summary>
            Row = RowCell,
            Cell = RowCell,
            Item = RowCell,
        }

        #endregion
    }
}
