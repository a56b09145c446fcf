/*
 * Describes a histogram of one numeric series, storing a bar width under the BarW option and up to
 * two colours in a PlotConfig of type Histogram. With a width and fill colour alone, the second
 * colour is set to black; the four-argument form takes it from the script. Children lists the
 * series and styling, and ValRefs the series alone. Value and aggregation calls forward to the
 * series.
 */
using System.Collections.Generic;
using System.Linq;
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_HISTOGRAM : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_HISTOGRAM(NumValueRef func)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Histogram);
        }

        public PLOT_HISTOGRAM(NumValueRef func, NumValueRef colwidth, ColorValueRef fillcolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Histogram);
            mPlotConfig.AddOption("BarW", colwidth);
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(fillcolor);
            // With no line colour supplied, black fills the second slot, so the list still has two
            // colours.
            mPlotConfig.Colors.Add(new ColorValue(Color.Black));

        }

        public PLOT_HISTOGRAM(NumValueRef func, NumValueRef colwidth, ColorValueRef fillcolor, ColorValueRef linecolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Histogram);
            mPlotConfig.AddOption("BarW", colwidth);
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(fillcolor);
            mPlotConfig.Colors.Add(linecolor);
        }

        #region Accessors

        public override ValueRef[] Children 
        { 
            get 
            {
                List<ValueRef> v = new List<ValueRef>();
                v.Add(mVal);
                // Weight and style are listed even though no constructor sets them, so they hold
                // whatever the new PlotConfig started with.
                v.Add(mPlotConfig.LineWeight);
                v.Add(mPlotConfig.LineStyle);
                foreach (ColorValueRef arg in mPlotConfig.Colors)
                    v.Add(arg);
                // BarW is appended last, and only when a ValueRef is stored there. For the
                // four-argument form the array is 1 + 1 + 1 + 2 + 1 = 6 entries.
                var colw = mPlotConfig.GetOption("BarW") as ValueRef;
                if (colw != null)
                    v.Add(colw);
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
