/*
 * Describes a wavecrest plot of one numeric series with a PlotConfig of type Wavecrest, storing a
 * centre value and the overbought and oversold levels as named options. The longer constructor
 * also sets the line weight and two colours, a line colour and a crest colour. Children appends
 * the three options after the styling, and value and aggregation calls forward to the series.
 */
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_WAVECREST : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_WAVECREST(NumValueRef func, NumValueRef cent, NumValueRef ovrs, NumValueRef ovrb)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Wavecrest);
            // The oversold level is the third argument and the overbought level the fourth, yet
            // each goes in under its own key, so the differing order of these calls does not swap
            // them.
            mPlotConfig.AddOption("CenterValue", cent);
            mPlotConfig.AddOption("OverBoughtLevel", ovrb);
            mPlotConfig.AddOption("OverSoldLevel", ovrs);
        }

        public PLOT_WAVECREST(NumValueRef func, NumValueRef cent, NumValueRef ovrs, NumValueRef ovrb, NumValueRef lineweight, ColorValueRef linecolor, ColorValueRef crestcolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Wavecrest);
            mPlotConfig.AddOption("CenterValue", cent);
            mPlotConfig.AddOption("OverBoughtLevel", ovrb);
            mPlotConfig.AddOption("OverSoldLevel", ovrs);
            mPlotConfig.LineWeight = lineweight;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            // The line colour sits at index 0 and the crest colour at index 1.
            mPlotConfig.Colors.Add(crestcolor);
        }

        #region Accessors

        public override ValueRef[] Children
        {
            get
            {
                List<ValueRef> v = new List<ValueRef>();
                v.Add(mVal);
                v.Add(mPlotConfig.LineWeight);
                v.Add(mPlotConfig.LineStyle);
                // With the seven-argument constructor this gives 1 + 1 + 1 + 2 = 5 entries before
                // the three options, 8 in all.
                foreach (ColorValueRef arg in mPlotConfig.Colors)
                    v.Add(arg);
                // Options are appended centre, overbought, oversold, which is not the argument
                // order of the constructors.
                var center = mPlotConfig.GetOption("CenterValue") as ValueRef;
                if (center != null)
                    v.Add(center);
                var ovrb = mPlotConfig.GetOption("OverBoughtLevel") as ValueRef;
                if (ovrb != null)
                    v.Add(ovrb);
                var ovrs = mPlotConfig.GetOption("OverSoldLevel") as ValueRef;
                if (ovrs != null)
                    v.Add(ovrs);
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
