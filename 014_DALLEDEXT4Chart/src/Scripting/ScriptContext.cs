/*
 * Groups the interpreter, the bar data it runs over and a range of token indexes into a single
 * immutable object. This gives code that evaluates part of a script everything it needs in one
 * argument.
 */
using System;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Scripting
{
  internal class ScriptContext
  {
    private ScriptInterpreter mInterp;
    private BarDataSeries mBarData;
    private Range<int> mTokenIndexRange;
    public ScriptContext(ScriptInterpreter interp, BarDataSeries barData, Range<int> tokenIndexRange)
    {
      mInterp = interp;
      mBarData = barData;
      mTokenIndexRange = tokenIndexRange;
    }
    public ScriptInterpreter ScriptInterpreter
    {
      get { return mInterp; }
    }
    public BarDataSeries BarData
    {
      get { return mBarData; }
    }
    public Range<int> TokenIndexRange
    {
      get { return mTokenIndexRange; }
    }
  }
}
