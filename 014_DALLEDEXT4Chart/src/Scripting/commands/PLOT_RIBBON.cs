/*
 * Describes a ribbon plot in a PlotConfig of type Ribbon. The three-argument constructor stores
 * three series (centre, top, bottom) with default styling. The longer ones store two (top, bottom)
 * plus a width and two colours, and the longest also adds a FillOpacity option and an Offset.
 * Children flattens whatever series and styling exist, ValRefs returns the stored series, and
 * GetAggregation takes the first stored series.
 */
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_RIBBON : NumValueRef, IPlotFunction
    {
        PlotConfig mPlotConfig;
        /// <summary>
        /// Holds three series after the three-argument constructor and two after the others, so
        /// index 0 is the centre in one case and the top in the other.
        /// </summary>
        List<NumValueRef> mVals = new List<NumValueRef>();

        public PLOT_RIBBON(NumValueRef centfunc, NumValueRef bandtopfunc, NumValueRef bandbottfunc)
        {
            mVals.Add(centfunc);
            mVals.Add(bandtopfunc);
            mVals.Add(bandbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Ribbon);
        }

        public PLOT_RIBBON(NumValueRef ribbontopfunc, NumValueRef ribbonbottfunc, NumValueRef linewidth, ColorValueRef color1, ColorValueRef color2)
        {
            mVals.Add(ribbontopfunc);
            mVals.Add(ribbonbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Ribbon);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(color1);
            // The two colours go in as the script gives them; the list is cleared first, so no
            // default colours remain ahead of them.
            mPlotConfig.Colors.Add(color2);
        }

        public PLOT_RIBBON(NumValueRef ribbontopfunc, NumValueRef ribbonbottfunc, NumValueRef linewidth, ColorValueRef color1, ColorValueRef color2, NumValueRef fillopacity, NumValueRef offset)
        {
            mVals.Add(ribbontopfunc);
            mVals.Add(ribbonbottfunc);
            mPlotConfig = new PlotConfig(ChartPlotType.Ribbon);
            mPlotConfig.LineWeight = linewidth;
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(color1);
            mPlotConfig.Colors.Add(color2);
            mPlotConfig.AddOption("FillOpacity", fillopacity);
            mPlotConfig.Offset = offset;
        }

        #region Accessors

        public override ValueRef[] Children
        {
            get
            {
                List<ValueRef> v = new List<ValueRef>();
                foreach (var i in mVals)
                    v.Add(i);
                v.Add(mPlotConfig.LineWeight);
                v.Add(mPlotConfig.LineStyle);
                foreach (ColorValueRef arg in mPlotConfig.Colors)
                    v.Add(arg);
                // FillOpacity is appended only when it is stored as a ValueRef, which here happens
                // with the seven-argument constructor. That form yields 2 + 1 + 1 + 2 + 1 = 7
                // entries.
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
            // Returns null for every index; the ribbon's series are exposed through ValRefs.
            return null;
        }

        public override int GetAggregation()
        {
            return mVals[0].GetAggregation();
        }  
    }
}
