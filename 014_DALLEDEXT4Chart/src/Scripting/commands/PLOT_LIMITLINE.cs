/*
 * Plots a limit line from one numeric value with a PlotConfig of type LimitLine, gray by default.
 * The three- and four-argument constructors replace weight and colour, and the four-argument one
 * also replaces the line style. Any other setting stays at PlotConfig's default. ValRefs and the
 * value and aggregation calls all go to the single limit value.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_LIMITLINE : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_LIMITLINE(NumValueRef limitvalue)
        {
            mVal = limitvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.LimitLine);
            // Clearing before adding keeps exactly one colour, so Children's Colors[0] exists for
            // every constructor.
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(new ColorValue(Color.Gray));
        }

        public PLOT_LIMITLINE(NumValueRef limitvalue, NumValueRef linewidth, ColorValueRef linecolor)
        {
            mVal = limitvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.LimitLine);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        public PLOT_LIMITLINE(NumValueRef limitvalue, NumValueRef linewidth, ColorValueRef linecolor, ValueRef linestyle)
        {
            mVal = limitvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.LimitLine);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.LineStyle = linestyle;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        #region Accessors

        /// <summary>
        /// Returns the limit value, then weight, style and colour.
        /// </summary>
        public override ValueRef[] Children { get { return new ValueRef[] { mVal, mPlotConfig.LineWeight, mPlotConfig.LineStyle, mPlotConfig.Colors[0] }; } }
        public PlotConfig PlotConfig { get { return mPlotConfig; } }
        
        public ValueRef[] ValRefs
        {
            get
            {
                // The limit value is the sole data series; the styling appears in Children but not
                // here.
                return new ValueRef[] { mVal };
            }
        }       
        #endregion

        public override double? GetNumValue(int index)
        {
            // Passes through the limit value at the index, or null when it has none.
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
