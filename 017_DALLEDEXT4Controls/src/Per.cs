/// <summary>
/// Time interval for statistical volume in Volume Profile
/// </summary>
internal enum Per
{
    /// <summary>
    /// Statistical trade volume per hour
    /// </summary>
    Hour,

    /// <summary>
    /// Statistical trade volume per day
    /// </summary>
    Day,

    /// <summary>
    /// Statistical trade volume per all time - represents all trades since the contract was loaded into Connect.
    /// </summary>
    Ever
}
