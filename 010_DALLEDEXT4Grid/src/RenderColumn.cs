/*
 * Pairs a grid column with the horizontal pixel ranges of its header and of its cells; both ranges
 * are readonly after construction.
 */
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Grid;

internal class RenderColumn
{
    private GridColumn mColumn;

    public readonly Range<int> HeaderXBounds;
    public readonly Range<int> CellXBounds;

    public RenderColumn(
        GridColumn col,
        Range<int> hdrxbounds,
        Range<int> cellxbounds)
    {
        mColumn = col;
        HeaderXBounds = hdrxbounds;
        CellXBounds = cellxbounds;
    }

    public GridColumn Column => mColumn;

    public override string ToString()
    {
        return string.Format("{0} x:{1} hdrx:{2}", mColumn, HeaderXBounds, CellXBounds);
    }
}
