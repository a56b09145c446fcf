/*
 * One sort key, made of a column data index and a direction; RowComparer ignores keys whose
 * direction is None.
 */
namespace DALLEDEX.T4Grid.GridData;


internal struct RowSort
{
    public RowSort(int dataidx, SortDirection dir)
    {
        DataIndex = dataidx;
        Direction = dir;
    }

    public int DataIndex;
    public SortDirection Direction;
}
