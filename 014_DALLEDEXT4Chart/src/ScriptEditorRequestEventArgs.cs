using System;
using DALLEDEX.T4Chart.Studies.Definitions;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Event arguments for script editor request events.
    /// </summary>
    public class ScriptEditorRequestEventArgs : EventArgs
    {
        /// <summary>
        /// Gets study definition.
        /// </summary>
        public ScriptedStudyDefinition ScriptDefinition { get; }

        /// <summary>
        /// The definition is stored as given, with no null check.
        /// </summary>
        public ScriptEditorRequestEventArgs(ScriptedStudyDefinition definition)
        {
            ScriptDefinition = definition;
        }
    }
}
