/*
 * Choice between Fill and Manual column layout for the mini-market.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    public enum ColumnLayoutMode
    {
        Fill,
        Manual
    }
}
