/*
 * Event data for a change to a scripted study definition. It carries the affected definition and,
 * when the two-argument constructor is used, the updated definition; otherwise
 * UpdatedScriptDefinition is null.
 */
using System;
using DALLEDEX.T4Chart.Studies.Definitions;

namespace DALLEDEX.T4Chart.Scripting
{
  public class ScriptChangedEventArgs : EventArgs
  {
    private readonly ScriptedStudyDefinition mScriptDef = null;
    private readonly ScriptedStudyDefinition mUpdatedScriptDef = null;
    internal ScriptChangedEventArgs(ScriptedStudyDefinition sdef)
    {
      mScriptDef = sdef;
    }
    internal ScriptChangedEventArgs(ScriptedStudyDefinition sdef, ScriptedStudyDefinition newsdef)
    {
      mScriptDef = sdef;
      mUpdatedScriptDef = newsdef;
    }
    public ScriptedStudyDefinition ScriptDefinition
    {
      get { return mScriptDef; }
    }
    public ScriptedStudyDefinition UpdatedScriptDefinition
    {
      get { return mUpdatedScriptDef; }
    }
  }
}
