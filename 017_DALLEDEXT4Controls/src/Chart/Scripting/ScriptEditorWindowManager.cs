/*
 * Tracks at most one open editor form per scripted study, keyed by StudyID, through a single
 * process-wide instance. Registering a second form for the same StudyID closes the earlier form
 * first. Lookups return null for a study with no registered form.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Studies.Definitions;

namespace DALLEDEX.T4Controls.Chart.Scripting
{
    public class ScriptEditorWindowManager
    {
        public static readonly ScriptEditorWindowManager Instance;
        static ScriptEditorWindowManager() {
            Instance = new ScriptEditorWindowManager();
        }

        /// <summary>
        /// Key is the study's StudyID, so two definitions sharing an ID share one editor slot.
        /// </summary>
        private Dictionary<string, Form> mEditorWindows = new Dictionary<string, Form>();

        private ScriptEditorWindowManager() {}

        public Form GetEditorWindow(ScriptedStudyDefinition sdef) {
            Form result = null;
            if (mEditorWindows.TryGetValue(sdef.StudyID, out result)) {
                return result;
            }
            return null;
        }

        public void RegisterEditorWindow(ScriptedStudyDefinition sdef, Form form) {
            // A null definition is ignored and nothing is registered.
            if (sdef == null) return;
            if (mEditorWindows.ContainsKey(sdef.StudyID)) {
                // The replaced form is closed before its entry is dropped, so it is not left open
                // but untracked.
                mEditorWindows[sdef.StudyID].Close();
                mEditorWindows.Remove(sdef.StudyID);
            }
            mEditorWindows[sdef.StudyID] = form;
        }

        public void DeRegisterEditorWindow(ScriptedStudyDefinition sdef) {
            if (mEditorWindows.ContainsKey(sdef.StudyID)) {
                mEditorWindows.Remove(sdef.StudyID);
            }
        }
    }
}
