/*
 * Maps the chart's line style to a GDI+ dash style: Dash and Dot map directly, and any other
 * value, including an undefined one, gives Solid.
 */
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Chart {
    internal static class Enums {
        public static DashStyle ConvertLineStyleToDashStyle(LineStyle lineStyle) {
            switch (lineStyle) {
                case LineStyle.Dash:
                    return DashStyle.Dash;
                case LineStyle.Dot:
                    return DashStyle.Dot;
                default:
                    return DashStyle.Solid;
            }
        }
    }
}
