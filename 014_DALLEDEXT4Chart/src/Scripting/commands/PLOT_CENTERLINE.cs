/*
 * Plots a line of the LimitLine kind from one numeric value, defaulting to a dashed style and,
 * when no colour is given, gray. The first two constructors force the dash, while the
 * four-argument one takes the style from the script instead. GetNumValue and GetAggregation both
 * forward to the single wrapped value.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_CENTERLINE : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_CENTERLINE(NumValueRef centvalue)
        {
            mVal = centvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.LimitLine);
            mPlotConfig.LineStyle = new Value(LineStyle.Dash);
            // Clearing first leaves exactly one colour, which Children reads as Colors[0].
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(new ColorValue(Color.Gray));
        }

        public PLOT_CENTERLINE(NumValueRef centvalue, NumValueRef linewidth, ColorValueRef linecolor)
        {
            mVal = centvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.LimitLine);
            mPlotConfig.LineStyle = new Value(LineStyle.Dash);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        public PLOT_CENTERLINE(NumValueRef centvalue, NumValueRef linewidth, ColorValueRef linecolor, ValueRef linestyle)
        {
            mVal = centvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.LimitLine);
            mPlotConfig.LineWeight = linewidth;
            // Here the script's style replaces the dash that the other constructors set.
            mPlotConfig.LineStyle = linestyle;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        #region Accessors

        /// <summary>
        /// Returns the centre value, then weight, style and colour.
        /// </summary>
        public override ValueRef[] Children { get { return new ValueRef[] { mVal, mPlotConfig.LineWeight, mPlotConfig.LineStyle, mPlotConfig.Colors[0] }; } }
        public PlotConfig PlotConfig { get { return mPlotConfig; } }

        public ValueRef[] ValRefs
        {
            get
            {
                // ValRefs holds the centre value alone, while Children also carries the styling.
                return new ValueRef[] { mVal };
            }
        }
        #endregion

        public override double? GetNumValue(int index)
        {
            // Forwards the wrapped value at the index; a null result stays null.
            double? v = mVal.GetNumValue(index);
            if (v.HasValue)
            {
                return (double)(v.Value);
            }
            return null;
        }

        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }
}
