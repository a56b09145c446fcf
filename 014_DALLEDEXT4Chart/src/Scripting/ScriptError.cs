/*
 * An immutable record of one script error: where it starts, how many characters it covers, and its
 * message.
 */
namespace DALLEDEX.T4Chart.Scripting
{
  public sealed class ScriptError
  {
    public readonly int StartCharacter;
    public readonly int Length;
    public readonly string ErrorMessage;
    public ScriptError(int startChar, int len, string msg)
    {
      StartCharacter = startChar;
      Length = len;
      ErrorMessage = msg;
    }
    /// <summary>
    /// Produces a one-line form that is useful in trace output.
    /// </summary>
    public override string ToString()
    {
      return string.Format("ScriptError: StartCharacter: {0}, Length: {1}, ErrorMessage: '{2}'", StartCharacter, Length, ErrorMessage);
    }
  }
}
