/*
 * Turns ANTLR parser errors into errors registered on the interpreter, each tied to the index of
 * the offending token. Free-text messages are kept in a local list and traced.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Scripting
{
  internal class ScriptErrorReporter : IScriptErrorReporter
  {
    private ScriptInterpreter mInterp;
    public ScriptErrorReporter(ScriptInterpreter interp)
    {
      mInterp = interp;
    }

    private List<String> mErrorMessages = new List<string>();

    #region IScriptErrorReporter Members
    /// <summary>
    /// A missing-token exception reports the expected token's name and returns early, so it is
    /// never traced. Any other exception with a token is registered as a generic syntax error.
    /// Every path that reaches the end is traced, even when there is no interpreter or no token.
    /// </summary>
    public void DisplayRecognitionError(string[] tokenNames, Antlr.Runtime.RecognitionException ex)
    {
      if (mInterp != null)
      {
        if (ex is Antlr.Runtime.MissingTokenException)
        {
          var missingTokenEx = ex as Antlr.Runtime.MissingTokenException;
          // A range that starts and ends on the same index marks a single token.
          mInterp.RegisterError(new Range<int>(ex.Token.TokenIndex, ex.Token.TokenIndex), string.Format("Expected {0} is missing.", tokenNames[missingTokenEx.Expecting]));
          return;
        }
      }
      if (mInterp != null && ex.Token != null)
      {
        mInterp.RegisterError(new Range<int>(ex.Token.TokenIndex, ex.Token.TokenIndex), "Syntax error.");
      }
      global::Tracing.ErrorTrace("ScriptErrorReporter.DisplayRecognitionException(), {0}", ex);
    }

    public void EmitErrorMessage(string msg)
    {
      mErrorMessages.Add(msg);
      global::Tracing.ErrorTrace("Scripting Error: {0}", msg);
    }
    #endregion
  }
}
