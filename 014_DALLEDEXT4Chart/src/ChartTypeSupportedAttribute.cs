using System;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Says whether a study can be used on a chart of the given type (Renko and Point and Figure
    /// charts offer only studies that say so; see ChartTypeStudyFilter).
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true, Inherited = true)]
    public class ChartTypeSupportedAttribute : Attribute
    {
        public ChartTypeSupportedAttribute(ChartType chartType, bool isSupported = true)
        {
            ChartType = chartType;
            IsSupported = isSupported;
        }

        public ChartType ChartType { get; }
        public bool IsSupported { get; }
    }
}
