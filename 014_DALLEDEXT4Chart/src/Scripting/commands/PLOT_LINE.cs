/*
 * Turns one numeric series into a line plot with a PlotConfig of type Line. Seven constructors
 * cover combinations of colour, line width, line style and an Offset. The argument types tell the
 * colour-and-offset form (ColorValueRef, NumValueRef) from the width-and-colour form (NumValueRef,
 * ColorValueRef). Each overload sets only what it is given, so the rest stays at PlotConfig's
 * defaults. Children flattens series and styling, while ValRefs, GetNumValue and GetAggregation
 * work on the single series.
 */
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_LINE : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_LINE(NumValueRef func)
        {
            mVal = func;
            // With just the series, colours, weight and style all come from the PlotConfig
            // constructor.
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
        }

        public PLOT_LINE(NumValueRef func, ColorValueRef linecolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
            // Clear removes PlotConfig's starting colours, so the script's colour is the one and
            // only entry.
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        public PLOT_LINE(NumValueRef func, ColorValueRef linecolor, NumValueRef offset)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            // The offset is stored on the PlotConfig; here it is the third argument, after the
            // colour.
            mPlotConfig.Offset = offset;
        }

        public PLOT_LINE(NumValueRef func, NumValueRef linewidth, ColorValueRef linecolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        public PLOT_LINE(NumValueRef func, NumValueRef linewidth, ColorValueRef linecolor, NumValueRef offset)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            mPlotConfig.Offset = offset;
        }

        /// <summary>
        /// This style overload has no offset; the five-argument constructor below adds one after
        /// the style.
        /// </summary>
        public PLOT_LINE(NumValueRef func, NumValueRef linewidth, ColorValueRef linecolor, ValueRef linestyle)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.LineStyle = linestyle;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        public PLOT_LINE(NumValueRef func, NumValueRef linewidth, ColorValueRef linecolor, ValueRef linestyle, NumValueRef offset)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Line);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.LineStyle = linestyle;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            mPlotConfig.Offset = offset;
        }

        #region Accessors

        public override ValueRef[] Children
        {
            get
            {
                // The order is series, weight, style, then each colour. A one-colour overload
                // gives four entries.
                List<ValueRef> v = new List<ValueRef>();
                v.Add(mVal);
                v.Add(mPlotConfig.LineWeight);
                v.Add(mPlotConfig.LineStyle);
                foreach (ColorValueRef arg in mPlotConfig.Colors)
                    v.Add(arg);
                return v.ToArray();
            }
        }
        public PlotConfig PlotConfig { get { return mPlotConfig; } }

        public ValueRef[] ValRefs
        {
            get
            {
                return new ValueRef[] { mVal };
            }
        }
        #endregion

        public override double? GetNumValue(int index)
        {
            // Passes through the series value at the index, or null when it has none.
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
