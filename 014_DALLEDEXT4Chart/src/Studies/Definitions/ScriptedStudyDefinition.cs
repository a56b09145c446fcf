/*
 * Holds an unchangeable definition of a study whose logic is a script, exposing it as
 * IStudyDefinition; whether it counts as built-in and which user role it needs both follow from
 * its script type.
 */
using DALLEDEX.T4Grid.Configuration;
namespace DALLEDEX.T4Chart.Studies.Definitions {
    public class ScriptedStudyDefinition : IStudyDefinition {
        private readonly string mId;
        internal ScriptedStudyDefinition(string id, StudyType type, string script, string name, string label, string descr, ChartScriptType scripttype, StudyCategory category) {
            mId = id;
            StudyType = type;
            Script = script;
            StudyName = name;
            ScriptLabel = label;
            StudyDescription = descr;
            ScriptType = scripttype;
            StudyCategory = category;
        }
        public override string ToString() {
            return string.Format("Script: {0} ({1}), Type: {2}, Category: {3}, ID: {4}", StudyName, ScriptLabel, ScriptType, StudyCategory, mId);
        }
        public StudyCategory StudyCategory { get; }
        /// <summary>
        /// With no explicit id, the id is built from type and name, e.g. type Overlay and name Foo
        /// give "Overlay.Foo", so two id-less scripts with the same type and name share an id.
        /// </summary>
        public string StudyID { get { return (string.IsNullOrEmpty(mId) ? string.Format("{0}.{1}", StudyType, StudyName) : mId); } }
        public int GroupID { get { return (int)StudyCategory; } }
        public string GroupName { get { return StudyCategory.GetEnumValueDescription(); } }
        public string StudyName { get; }
        public string StudyDescription { get; }
        public StudyType StudyType { get; }
        public bool BuiltIn { get { return ScriptType == ChartScriptType.BuiltIn; } }
        /// <summary>
        /// Any script type other than BuiltIn needs the PowerUser role.
        /// </summary>
        public UserRole UserRole { get { return ScriptType == ChartScriptType.BuiltIn ? UserRole.Standard : UserRole.PowerUser; } }
        public string Script { get; }
        public ChartScriptType ScriptType { get; }
        public string ScriptLabel { get; }
    }
}
