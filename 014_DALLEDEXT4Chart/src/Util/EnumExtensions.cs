using System;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
    internal static class EnumExtensions
    {
        /// <summary>
        /// The value's [Description] text, or its name.
        /// </summary>
        public static string GetEnumValueDescription(this Enum value)
        {
            return ConfigUtil.GetEnumValueDescription(value);
        }
    }
}
