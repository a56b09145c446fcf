/*
 * Reports total and displayed row counts after a change in row count.
 */
namespace DALLEDEX.T4Grid;

public class RowCountChangedEventArgs : System.EventArgs
{
    private int mTotalRows;
    private int mDisplayRows;

    internal RowCountChangedEventArgs(int totalrows, int displayrows)
    {
        mTotalRows = totalrows;
        mDisplayRows = displayrows;
    }

    public int TotalRows => mTotalRows;

    public int DisplayRows => mDisplayRows;

    /// <summary>
    /// Derived on each read; with 100 total rows and 80 displayed, it returns 20.
    /// </summary>
    public int FilteredRows => mTotalRows - mDisplayRows;

    public override string ToString()
    {
        return string.Format("Total Rows: {0}, Display Rows: {1}",
            mTotalRows,
            mDisplayRows);
    }
}
