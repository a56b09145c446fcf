namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// Ids of the handles of a two-point drawing object.
    /// </summary>
    public enum Handle
    {
        Start,
        Middle,
        End
    }

    /// <summary>
    /// Ids of the handles of an object fixed to the first and last bar of its span.
    /// </summary>
    public enum HandleType
    {
        BarStart,
        BarEnd
    }
}
