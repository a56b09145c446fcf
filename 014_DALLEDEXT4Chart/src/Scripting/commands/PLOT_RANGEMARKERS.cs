/*
 * Describes a pair of range markers drawn from a top and a bottom numeric series, with a
 * PlotConfig of type RangeMarkers. Every constructor leaves exactly two colours, line then fill.
 * ColorValue.Empty goes in the fill slot when the script gives no fill colour, which keeps
 * Children's fixed Colors[1] read in range. Overloads with a style take it before the line colour.
 * GetNumValue and GetAggregation use the top series, while ValRefs returns both.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_RANGEMARKERS : NumValueRef, IPlotFunction
    {
        NumValueRef mTopVal;
        NumValueRef mBottVal;
        PlotConfig mPlotConfig;

        public PLOT_RANGEMARKERS(NumValueRef topvalue, NumValueRef bottvalue)
        {
            mTopVal = topvalue;
            mBottVal = bottvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.RangeMarkers);
            mPlotConfig.Colors.Clear();
            // A gray line and ColorValue.Empty as fill when only the two series are given.
            mPlotConfig.Colors.Add(new ColorValue(Color.Gray));
            mPlotConfig.Colors.Add(ColorValue.Empty);
        }

        public PLOT_RANGEMARKERS(NumValueRef topvalue, NumValueRef bottvalue, NumValueRef linewidth, ColorValueRef linecolor)
        {
            mTopVal = topvalue;
            mBottVal = bottvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.RangeMarkers);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            // No fill argument here, so ColorValue.Empty keeps the second slot filled.
            mPlotConfig.Colors.Add(ColorValue.Empty);
        }

        public PLOT_RANGEMARKERS(NumValueRef topvalue, NumValueRef bottvalue, NumValueRef linewidth, ColorValueRef linecolor, ColorValueRef fillcolor)
        {
            mTopVal = topvalue;
            mBottVal = bottvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.RangeMarkers);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            mPlotConfig.Colors.Add(fillcolor);
        }

        /// <summary>
        /// The argument order is width, style, colour, unlike PLOT_LIMITLINE, where the style comes
        /// last.
        /// </summary>
        public PLOT_RANGEMARKERS(NumValueRef topvalue, NumValueRef bottvalue, NumValueRef linewidth, ValueRef linestyle, ColorValueRef linecolor)
        {
            mTopVal = topvalue;
            mBottVal = bottvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.RangeMarkers);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.LineStyle = linestyle;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            mPlotConfig.Colors.Add(ColorValue.Empty);
        }

        public PLOT_RANGEMARKERS(NumValueRef topvalue, NumValueRef bottvalue, NumValueRef linewidth, ValueRef linestyle, ColorValueRef linecolor, ColorValueRef fillcolor)
        {
            mTopVal = topvalue;
            mBottVal = bottvalue;
            mPlotConfig = new PlotConfig(ChartPlotType.RangeMarkers);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.LineStyle = linestyle;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            mPlotConfig.Colors.Add(fillcolor);
        }

        #region Accessors

        /// <summary>
        /// Returns the top and bottom series, then weight, style and the line and fill colours.
        /// </summary>
        public override ValueRef[] Children { get { return new ValueRef[] { mTopVal, mBottVal, mPlotConfig.LineWeight, mPlotConfig.LineStyle, mPlotConfig.Colors[0], mPlotConfig.Colors[1] }; } }
        public PlotConfig PlotConfig { get { return mPlotConfig; } }

        public ValueRef[] ValRefs
        {
            get
            {
                // Top first, then bottom, matching the constructor arguments.
                return new ValueRef[] { mTopVal, mBottVal };
            }
        }
        #endregion

        public override double? GetNumValue(int index)
        {
            // The top series supplies the value at the index; the bottom one is not consulted
            // here.
            double? v = mTopVal.GetNumValue(index);
            if (v.HasValue)
            {
                return (double)(v.Value);
            }
            return null;
        }

        /// <summary>
        /// Returns the aggregation of the top series, like the other plots, which return that of a single series.
        /// </summary>
        public override int GetAggregation()
        {
            return mTopVal.GetAggregation();
        }
    }
}
