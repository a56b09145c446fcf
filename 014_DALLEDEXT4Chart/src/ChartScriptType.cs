namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Represents the various types of chart scripts.
    /// </summary>
    public enum ChartScriptType
    {
        /// <summary>Not set</summary>
        Undefined,
        /// <summary>A template, used to store settings in the user's toolbar.</summary>
        Template,
        /// <summary>Script shipped with the product - eg. the "default" script for each instrument type.</summary>
        BuiltIn,
        /// <summary>A user defined script.</summary>
        UserDefined
    }
}
