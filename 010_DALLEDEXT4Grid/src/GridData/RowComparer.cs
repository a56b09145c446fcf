/*
 * Orders grid rows, passed as IDataRow, by a list of column sort keys, with RowId as the final
 * tie-breaker. The constructor keeps only the sorts whose direction is not None, in the order
 * given. Compare computes this built-in result first. If a custom handler was supplied, it then
 * passes both rows and that result to the handler and returns whatever the handler gives back.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace DALLEDEX.T4Grid.GridData;

internal sealed class RowComparer : IComparer
{
    public RowComparer()
    {
    }

    /// <summary>
    /// Builds parallel arrays: mColumnIndicies[i] and mSortDirections[i] together describe the i-th
    /// sort key.
    /// </summary>
    public RowComparer(RowSort[] sorts, T4Grid.CustomCompareRowsHandler customcomparer)
    {
        List<int>           idxlist = new List<int>();
        List<SortDirection> dirlist = new List<SortDirection>();

        foreach(var s in sorts)
        {
            if (s.Direction != SortDirection.None)
            {
                idxlist.Add(s.DataIndex);
                dirlist.Add(s.Direction);
            }
        }//foreach(sorts)

        mColumnIndicies = idxlist.ToArray();
        mSortDirections = dirlist.ToArray();
        mCustomComparer = customcomparer;
    }

    public void DumpSortToTrace()
    {
        Tracing.InfoTrace("RowComparer.DumpSortToTrace()");
        Tracing.InfoTrace("------------------------------");

        Tracing.InfoTrace(" Sort:");
        for (var i=0; i<mColumnIndicies.Length; i++)
        {
            Tracing.InfoTrace("   DataIndex: {0, 10}, Dir: {1}", 
                        mColumnIndicies[i], mSortDirections[i]);
        }//for(mColumnIndices)

        Tracing.InfoTrace(" Customer Comparer: {0}", mCustomComparer);
    }

    #region IComparer implementation
    public int Compare(object x, object y)
    {
        var result = DoCompare(x, y);

        if (mCustomComparer != null)
            result = mCustomComparer(x as IDataRow, y as IDataRow, result, false);

        return result;
    }

    private int DoCompare(object x, object y)
    {
        // Null rows compare as equal and are only traced, so a sort continues instead of failing.
        if (x == null || y == null)
        {
            Tracing.ErrorTrace("RowComparer::Compare(), Error: One or more parameters passed to Compare() are null.");
            return 0;
        }

        var rx = (IDataRow)x;
        var ry = (IDataRow)y;

        int result = 0;

        //No items to sort by, so default to comparing row ids
        if (mColumnIndicies.Length == 0)
        {
            return rx.RowId.CompareTo(ry.RowId);
        }

        var colcount = mColumnIndicies.Length;

        for (var idx = 0; idx < colcount; idx++)
        {
            int colidx = mColumnIndicies[idx];

            var dir = mSortDirections[idx];

            var xv = rx[colidx] as IComparable;
            var yv = ry[colidx] as IComparable;

            // A value that is null or not IComparable sorts before one that is, before the
            // direction is applied.
            if ((xv != null) && (yv != null))
            {
                try
                {
                    result = xv.CompareTo(yv);
                }
                catch (ArgumentException ex)
                {
                    Tracing.ErrorTrace("RowComparer.Compare(), IComparer.Compare() failed. Comparing RowId's instead. Error: {0}", ex);
                    // If CompareTo rejects the other value's type, this comparison orders the rows
                    // by RowId with the current key's direction applied.
                    return rx.RowId.CompareTo(ry.RowId) * (dir == SortDirection.Descending ? -1 : 1);
                }
            }
            else if (xv == null && yv == null)
            {
                result = 0;
            }
            else if (xv == null && yv != null)
            {
                result = -1; //x < y
            }
            else if (xv != null && yv == null)
            {
                result = 1; //x > y
            }

            if (result != 0)
            {
                // The first key that differs decides the result, and Descending negates it; e.g.
                // values 3 and 5 give -1 ascending and 1 descending.
                return result * (dir == SortDirection.Descending ? -1 : 1);
            }
        }//for(mColumnIndices)

        // Rows equal on all keys fall back to ascending RowId, whatever the key directions.
        return rx.RowId.CompareTo(ry.RowId);
    }
    #endregion
    

    #region Data Members
    private T4Grid.CustomCompareRowsHandler? mCustomComparer;
    private int[] mColumnIndicies = new int[0];
    private SortDirection[] mSortDirections = new SortDirection[0];
    #endregion
}
