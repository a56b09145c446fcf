/*
 * Wraps one numeric series as a step plot with a PlotConfig of type Step, either with default
 * styling or with a given line width and colour. Children lists the series, weight, style and
 * colours, while ValRefs, GetNumValue and GetAggregation all go to the single series.
 */
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_STEP : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_STEP(NumValueRef func)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Step);
        }

        public PLOT_STEP(NumValueRef func, NumValueRef linewidth, ColorValueRef linecolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Step);
            mPlotConfig.LineWeight = linewidth;
            // Clearing first leaves the script's colour as the one entry.
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        #region Accessors

        public override ValueRef[] Children
        {
            get
            {
                // The order is series, weight, style, then each colour; the width-and-colour form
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
