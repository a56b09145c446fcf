namespace DALLEDEX.T4Chart
{
    /// <summary>Described the source of some data when being loaded into a tool.</summary>
    enum DataSource
    {
        /// <summary>Invalid/unknown</summary>
        Unknown,
        /// <summary>Data source is remote api.</summary>
        API,
        /// <summary>Dat source is locally generated.</summary>
        Generated
    }
}
