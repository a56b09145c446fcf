/*
 * Pairs a data row with a rectangle, both fixed at construction and exposed read-only.
 */
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid;

internal class RowBuffer
{
    private IDataRow mDataRow;
    private System.Drawing.Rectangle mBufferRect;

    public RowBuffer(IDataRow row, System.Drawing.Rectangle rect)
    {
        mDataRow = row;
        mBufferRect = rect;
    }

    public IDataRow DataRow => mDataRow;

    public System.Drawing.Rectangle BufferRect => mBufferRect;
}
