/*
 * Checks script text without chart data by building an interpreter over empty bars and returning
 * the errors it collected.
 */
using System.Collections.Generic;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Scripting
{
  public static class ScriptEvaluate
  {

    public static IList<ScriptError> EvaluateScript(string script)
    {
      var interp = new ScriptInterpreter(BarDataSeries.Empty, script);
      return interp.ScriptErrors;
    }
  }
}
