/*
 * Builds a point plot of one numeric series, holding point size, point style and two colours in a
 * PlotConfig of type Point. The script context is used only to report a bad style argument to the
 * interpreter, and construction still finishes after an error is registered. The two long
 * constructors differ in whether one colour fills both slots or fill and border are given
 * separately. Children lists size and style in place of weight and style, and the value and
 * aggregation calls forward to the series.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting.commands
{
    [ScriptingFunction]
    sealed class PLOT_POINTS : NumValueRef, IPlotFunction
    {
        NumValueRef mVal;
        PlotConfig mPlotConfig;

        public PLOT_POINTS(ScriptContext context, NumValueRef func)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Point);
            // Without styling arguments the points default to size 5 and a circle, and the colours
            // stay as PlotConfig set them.
            mPlotConfig.PointSize = new NumValue(5);
            mPlotConfig.PointStyle = new Value(PointStyle.Circle);
        }

        public PLOT_POINTS(ScriptContext context, NumValueRef func, NumValueRef pointsize, ValueRef pointstyle, ColorValueRef pointcolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Point);
            mPlotConfig.PointSize = pointsize;
            // The style is accepted only when its value type is PointStyle. Otherwise PointStyle
            // keeps whatever the new PlotConfig gave it.
            if (pointstyle.Type == typeof(PointStyle))
            {
                mPlotConfig.PointStyle = pointstyle;
            }
            else
            {
                // The token at the start of the argument's range names the bad input in the
                // message. When no token is found, the message falls back to a generic text.
                var token = context.ScriptInterpreter.GetToken(pointstyle.TokenIndexRange.Start);
                if (token != null)
                {
                    context.ScriptInterpreter.RegisterError(pointstyle.TokenIndexRange, string.Format("{0} is not a valid point style.", token.Text));
                }
                else
                {
                    context.ScriptInterpreter.RegisterError(pointstyle.TokenIndexRange, "Invalid valid point style.");
                }
            }
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(pointcolor);
            // The same colour is added twice, so fill and border match and the list still has two
            // entries.
            mPlotConfig.Colors.Add(pointcolor);
        }

        public PLOT_POINTS(ScriptContext context, NumValueRef func, NumValueRef pointsize, ValueRef pointstyle, ColorValueRef fillcolor, ColorValueRef bordercolor)
        {
            mVal = func;
            mPlotConfig = new PlotConfig(ChartPlotType.Point);
            mPlotConfig.PointSize = pointsize;
            if (pointstyle.Type == typeof(PointStyle))
            {
                mPlotConfig.PointStyle = pointstyle;
            }
            else
            {
                // Same check and error reporting as the five-argument constructor.
                var token = context.ScriptInterpreter.GetToken(pointstyle.TokenIndexRange.Start);
                if (token != null)
                {
                    context.ScriptInterpreter.RegisterError(pointstyle.TokenIndexRange, string.Format("{0} is not a valid point style.", token.Text));
                }
                else
                {
                    context.ScriptInterpreter.RegisterError(pointstyle.TokenIndexRange, "Invalid valid point style.");
                }
            }
            mPlotConfig.Colors.Clear();
            mPlotConfig.Colors.Add(fillcolor);
            mPlotConfig.Colors.Add(bordercolor);
        }

        #region Accessors

        public override ValueRef[] Children 
        { 
            get 
            {
                List<ValueRef> v = new List<ValueRef>();
                v.Add(mVal);
                // PointSize and PointStyle take the place that the line plots give to weight and
                // style. With two colours the array has five entries.
                v.Add(mPlotConfig.PointSize);
                v.Add(mPlotConfig.PointStyle);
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
