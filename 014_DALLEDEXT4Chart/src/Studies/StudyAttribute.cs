using System;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Attribute class implements Study designation (Display name, Unique ID) and Category heading ID and name information
    /// This attribute also defines the type of the study, Main chart or Secondary chart
    /// </summary>
    /// <remarks>
    /// <inheritdoc/>
    /// </remarks>
    [AttributeUsage(AttributeTargets.Class, Inherited=true, AllowMultiple = false)]
    public class StudyAttribute : Attribute
    {
        string mStudyID;
        int mGroupID;
        string mGroupName;
        string mStudyName;
        string mDescription;
        StudyType mStudyType;
        bool mEnabled;
        bool mIsPiggybackStudy;
        
        ///<summary>
        /// Default constructor, required parameters must be specified
        ///</summary>
        public StudyAttribute (string id, string name, StudyType studytype, StudyCategory category)
        {
            // The category enum value doubles as the group ID, and the group name is resolved
            // once, at construction.
            mStudyID = id;
            mGroupID = (int)category;
            mGroupName = ConfigUtil.GetEnumValueDescription (category, null);
            mStudyName = name;
            mStudyType = studytype;
            // The description starts empty and is set through the named Description property when
            // the attribute is applied.
            mDescription = string.Empty;
        }
        
        ///<summary>
        /// Identification for this study
        ///</summary>
        public string StudyID
        { 
            get { return mStudyID; }
        }
        
        ///<summary>
        /// Name for this study
        ///</summary>
        public string StudyName
        { 
            // The name is looked up as a resource key on every read, so the stored name acts as a
            // key, not display text.
            get { return ResourceManager.GetResourceString (this.GetType (), mStudyName); }
        }
        
        ///<summary>
        /// Type of Study
        ///</summary>
        public StudyType StudyType
        { 
            get { return mStudyType; }
        }
        
        ///<summary>
        /// Study description
        ///</summary>
        public string Description 
        { 
            // The description is resolved the same way as StudyName, so the stored value acts as a
            // resource key.
            get { return ResourceManager.GetResourceString (this.GetType (), mDescription); }
            set { mDescription = value; }
        }
        
        ///<summary>
        /// Identification for the grouping category the study belongs
        ///</summary>
        public int GroupID
        { 
            get { return mGroupID; }
        }
        
        ///<summary>
        /// Category name this study is in
        ///</summary>
        public string GroupName
        {
            get { return mGroupName; }
        }
        
        ///<summary>
        /// Study is available and enabled for use in the configuration settings
        ///</summary>
        public bool Enabled
        {
            // Enabled defaults to false unless it is set explicitly in the attribute usage.
            get { return mEnabled; }
            set { mEnabled = value; }
        }
        
        /// <summary>
        /// Indicates that the study is a piggyback of other, and thus should not be
        /// saved stand alone on the Chart Properties, only the host of the family should
        /// be saved and pass the job to it to handle piggyback studies.
        /// Additionally, these piggyback studies have a link drawn to their 'father', so
        /// that they can be selected with a single click.
        /// </summary>
        public bool IsPiggybackStudy 
        {
            // This is false unless set; piggyback studies are saved only through their host study.
            get { return mIsPiggybackStudy; }
            set { mIsPiggybackStudy = value; }
        }
    }
}
