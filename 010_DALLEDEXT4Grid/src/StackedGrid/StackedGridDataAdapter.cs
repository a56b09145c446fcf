/*
 * Abstract data source that the stacked grid reads from: rows are grouped into levels and
 * addressed by RowAddress, each with an ID and an update counter. Change tracking uses two
 * counters that subclasses raise with MarkChanged and MarkUpdated. A consumer polls CheckUpdated
 * with its own copies of both counters to learn what moved since its last poll. Empty is a shared
 * adapter with no levels and no rows.
 */
using System;
using System.Threading;


namespace DALLEDEX.T4Grid.StackedGrid
{
    public abstract class StackedGridDataAdapter
    {
        /// <summary>
        /// Both counters start at 0 and grow only through Interlocked.Increment. After int.MaxValue
        /// they wrap to int.MinValue, and CheckUpdated still reports that as a change because it
        /// tests for inequality.
        /// </summary>
        int mChangeIndex;
        int mUpdateIndex;

        /// <summary>
        /// Used as bit values: CheckUpdated can return Changed | Updated, which is 3 and has no
        /// name of its own. Test with a mask or HasFlag rather than with equality.
        /// </summary>
        public enum UpdateType
        {
            None =    0,
            Changed = 1,
            Updated = 2
        }

        public static readonly StackedGridDataAdapter Empty = new EmptyStackedGridDataAdapter();

        public abstract int GetLevelCount();
        public abstract int GetRecordCount(int level);
        public abstract int GetRowUpdateCounterIndex(int level);
        public abstract int GetRowUpdateCounter(RowAddress rowAddress);
        public abstract int GetRowCount(RowAddress parentAddress);
        public abstract Object GetRowID(RowAddress rowAddress);
        public abstract void UpdateRowData(RowAddress rowAddress, Object[] data);
        /// <summary>
        /// The base returns an empty string for every level.
        /// </summary>
        public virtual string NoRowText(int level)
        {
            return "";
        }

        /// <summary>
        /// The base stores nothing and returns false.
        /// </summary>
        public virtual Boolean CommitGridEdit(
                StackedGridView gridView,
                RowAddress rowAddress,
                int columnDataIndex,
                Object value)
        {
            return false;
        }

        public UpdateType CheckUpdated(
            ref int changeIndex,
            ref int updateIndex)
        {
            // Both counters are read once into locals, so the value compared and the value written
            // back are the same even if another thread increments meanwhile; that increment is
            // reported on the next poll. For example, if the caller holds 4 and 7 and the adapter
            // is at 5 and 7, changeIndex becomes 5 and the result is Changed. An immediate second
            // call then returns None.
            int localChangeIndex = mChangeIndex;
            int localUpdateIndex = mUpdateIndex;

            StackedGridDataAdapter.UpdateType rslt = StackedGridDataAdapter.UpdateType.None;

            if (changeIndex != localChangeIndex)
            {
                changeIndex = localChangeIndex;
                rslt |= StackedGridDataAdapter.UpdateType.Changed;
            }
            if (updateIndex != localUpdateIndex)
            {
                updateIndex = localUpdateIndex;
                rslt |= StackedGridDataAdapter.UpdateType.Updated;
            }

            return rslt;
        }

        protected void MarkChanged()
        {
            Interlocked.Increment(ref mChangeIndex);
        }

        protected void MarkUpdated()
        {
            Interlocked.Increment(ref mUpdateIndex);
        }

        /// <summary>
        /// Answers every query with a zero count, a -1 counter or a null ID, and ignores data
        /// updates.
        /// </summary>
        private class EmptyStackedGridDataAdapter : StackedGridDataAdapter
        {
            public override int GetLevelCount()
            {
                return 0;
            }

            public override int GetRecordCount(int level)
            {
                return 0;
            }

            public override int GetRowUpdateCounterIndex(int level)
            {
                return -1;
            }

            public override int GetRowUpdateCounter(
                    RowAddress rowAddress)
            {
                return -1;
            }

            public override int GetRowCount(
                RowAddress rowAddress)
            {
                return 0;
            }

            public override Object GetRowID(
                    RowAddress rowAddress)
            {
                return null;
            }

            public override void UpdateRowData(
                RowAddress rowAddress, Object[] data)
            {

            }

        }

    }
}
