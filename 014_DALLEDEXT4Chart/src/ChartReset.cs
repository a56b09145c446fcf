using System;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Represents the various items that can be reset.
    /// </summary>
    [Flags]
    public enum ChartReset
    {
        // flags enumeration - so we can use Xor to reset everything apart from the settings

        /// <summary>Nothing (zero) to reset.</summary>
        None = 0,
        /// <summary>Reset the data for the chart.</summary>
        Data = 1,
        /// <summary>Remove studies from the chart.</summary>
        Studies = 2,
        /// <summary>Remove tools from the chart.</summary>
        UserObjects = 4,
        /// <summary>Reset all settings of the chart.</summary>
        Settings = 8,

        /// <summary>Reset everything.</summary>
        All = (Data | Studies | UserObjects | Settings)
    }
}
