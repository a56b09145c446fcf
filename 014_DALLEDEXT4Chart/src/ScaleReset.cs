namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Which axes a reset affects.
    /// </summary>
    enum ScaleReset
    {
        // y
        ValueScales,
        // x
        TimeScale,
        // x & y
        Both
    }
}
