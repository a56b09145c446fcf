/*
 * Describes a study class found through its attributes: identity, grouping and study type come
 * from the StudyAttribute, the required role from the RequiresRoleAttribute, and the class and
 * assembly names plus the data-provider flag are kept for callers.
 */
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Grid.Configuration;
namespace DALLEDEX.T4Chart.Studies.Definitions {
    public class StudyDefinition : IStudyDefinition {
        private StudyAttribute mAttr;
        private RequiresRoleAttribute mUsrRoleAttr;
        private string mClass;
        private string mAssembly;
        private bool mIsDataProvider;

        /// <summary>
        /// Both attributes are stored as given without checks; a null role attribute makes UserRole
        /// throw when read, and a null study attribute does the same for every attribute-backed
        /// property.
        /// </summary>
        internal StudyDefinition(StudyAttribute attr, RequiresRoleAttribute usrroleattr, string studyclass, string studyassembly, bool isdataprovider) {
            mAttr = attr;
            mUsrRoleAttr = usrroleattr;
            mClass = studyclass;
            mAssembly = studyassembly;
            mIsDataProvider = isdataprovider;
        }
        public string StudyID { get { return mAttr.StudyID; } }
        public int GroupID { get { return mAttr.GroupID; } }
        public string GroupName { get { return mAttr.GroupName; } }
        public string StudyName { get { return mAttr.StudyName; } }
        public string StudyDescription { get { return mAttr.Description; } }
        public StudyType StudyType { get { return mAttr.StudyType; } }
        public bool BuiltIn { get { return true; } }
        public UserRole UserRole { get { return mUsrRoleAttr.UserRole; } }
        internal string Class { get { return mClass; } }
        internal string Assembly { get { return mAssembly; } }
        /// <summary>
        /// Enabled state comes from the study attribute, separately from BuiltIn, which is always
        /// true here.
        /// </summary>
        internal bool StudyEnabled { get { return mAttr.Enabled; } }
        public bool IsDataProvider { get { return mIsDataProvider; } }
        public override string ToString() {
            return "[" + StudyID + "] " + StudyName;
        }
    }
}
