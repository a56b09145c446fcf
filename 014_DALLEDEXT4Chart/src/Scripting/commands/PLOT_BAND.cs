/*
 * Builds a band plot from three numeric series (centre, upper edge, lower edge) and the styling a
 * script may add, all held in one PlotConfig of type Band. Each constructor fills mVals in that
 * fixed order, then overrides more of the PlotConfig as more arguments are given: line weight and
 * a line colour, then a fill colour, then a FillOpacity option. Children flattens the series and
 * every style value into one array. ValRefs exposes just the three series, and GetAggregation
 * defers to the centre series.
 */
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_BAND : NumValueRef, IPlotFunction
    {
        PlotConfig mPlotConfig;
        /// <summary>
        /// Holds exactly three series after any constructor: index 0 centre, 1 top, 2 bottom.
        /// GetAggregation and ValRefs rely on this order.
        /// </summary>
        List<NumValueRef> mVals = new List<NumValueRef>();

        public PLOT_BAND(NumValueRef centfunc, NumValueRef bandtopfunc, NumValueRef bandbottfunc)
        {
            mVals.Add(centfunc);
            mVals.Add(bandtopfunc);
            mVals.Add(bandbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Band);
        }

        public PLOT_BAND(NumValueRef centfunc, NumValueRef bandtopfunc, NumValueRef bandbottfunc, NumValueRef linewidth, ColorValueRef linecolor)
        {
            mVals.Add(centfunc);
            mVals.Add(bandtopfunc);
            mVals.Add(bandbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Band);
            mPlotConfig.LineWeight = linewidth;
            // Clear drops whatever colours the new PlotConfig starts with, so the script's line
            // colour ends up at index 0.
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
        }

        public PLOT_BAND(NumValueRef centfunc, NumValueRef bandtopfunc, NumValueRef bandbottfunc, NumValueRef linewidth, ColorValueRef linecolor, ColorValueRef fillcolor)
        {
            mVals.Add(centfunc);
            mVals.Add(bandtopfunc);
            mVals.Add(bandbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Band);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            // The fill colour goes second, after the line colour, giving a two-entry colour list.
            mPlotConfig.Colors.Add(fillcolor);
        }

        public PLOT_BAND(NumValueRef centfunc, NumValueRef bandtopfunc, NumValueRef bandbottfunc, NumValueRef linewidth, ColorValueRef linecolor, ColorValueRef fillcolor, NumValueRef fillopacity)
        {
            mVals.Add(centfunc);
            mVals.Add(bandtopfunc);
            mVals.Add(bandbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Band);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(linecolor);
            mPlotConfig.Colors.Add(fillcolor);
            mPlotConfig.AddOption("FillOpacity", fillopacity);
        }

        #region Accessors

        public override ValueRef[] Children
        {
            get
            {
                List<ValueRef> v = new List<ValueRef>();
                foreach (var i in mVals)
                    v.Add(i);
                // The order is series, weight, style, colours, then the optional opacity. For the
                // seven-argument constructor that is 3 + 1 + 1 + 2 + 1 = 8 entries.
                v.Add(mPlotConfig.LineWeight);
                v.Add(mPlotConfig.LineStyle);
                foreach (ColorValueRef arg in mPlotConfig.Colors)
                    v.Add(arg);
                // The as cast turns anything that is not a ValueRef into null, and then nothing is
                // appended. The three- to six-argument constructors never add FillOpacity.
                var fillopac = mPlotConfig.GetOption("FillOpacity") as ValueRef;
                if (fillopac != null)
                    v.Add(fillopac);
                return v.ToArray();
            }
        }

        public PlotConfig PlotConfig { get { return mPlotConfig; } }

        public ValueRef[] ValRefs
        {
            get
            {
                ValueRef[] vr = mVals.ToArray();
                return vr;
            }
        }
        #endregion

        public override double? GetNumValue(int index)
        {
            // Returns null for every index; the three series themselves are exposed through
            // ValRefs.
            return null;
        }

        public override int GetAggregation()
        {
            return mVals[0].GetAggregation();
        }
    }
}
