/*
 * Limits studies on Renko and point-and-figure charts to types that opt in through
 * ChartTypeSupportedAttribute; every other chart type accepts all studies.
 */
using System;
namespace DALLEDEX.T4Chart.Studies.Filter {
    internal class ChartTypeStudyFilter : IStudyFilter {
        private readonly ChartType mChartType;
        public ChartTypeStudyFilter(ChartType charttype) {
            mChartType = charttype;
        }
        bool IStudyFilter.IsSupported(Type studytype) {
            if (mChartType == ChartType.Renko || mChartType == ChartType.PointAndFigure) {
                object[] attrarray = studytype.GetCustomAttributes(typeof(ChartTypeSupportedAttribute), true);
                // The first attribute naming the current chart type decides, even when it says
                // unsupported; if none matches, the study is rejected.
                for (int i = 0; i < attrarray.Length; i++) {
                    ChartTypeSupportedAttribute attr = attrarray[i] as ChartTypeSupportedAttribute;
                    if (mChartType == attr.ChartType) {
                        return attr.IsSupported;
                    }
                }
                return false;
            } else {
                return true;
            }
        }
    }
}
