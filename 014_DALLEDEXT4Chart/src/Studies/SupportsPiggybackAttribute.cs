using System;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Declared on a study to name the add-on study that can sit on it. Inherited, so subclasses
    /// offer the same add-on.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    public class SupportsPiggybackAttribute : Attribute
    {
        /// <summary>
        /// The target studyid of the piggyback study.
        /// </summary>
        public readonly string PiggybackStudyID;

        public SupportsPiggybackAttribute(string piggybackStudyID)
        {
            PiggybackStudyID = piggybackStudyID;
        }
    }
}
