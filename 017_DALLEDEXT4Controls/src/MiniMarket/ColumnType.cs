namespace DALLEDEX.T4Controls.MiniMarket
{
    /// <summary>
    /// Column kinds of the mini market; numbering starts at 1.
    /// </summary>
    public enum ColumnType
    {
        Depth = 1,
        TradeHistory = 2,
        VolumeProfile = 3,  // Histogram row distribution based on the size of a column 
        VolumeLabels = 4 
    }
}
