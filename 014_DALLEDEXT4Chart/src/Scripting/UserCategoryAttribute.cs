/*
 * Marks a field with one StudyType, which can be read back through the StudyType property.
 */
using System;


namespace DALLEDEX.T4Chart.Scripting
{
	[AttributeUsage(AttributeTargets.Field, Inherited = true, AllowMultiple = false)]
	internal class UserCategoryAttribute : Attribute
	{
		private StudyType mStudyType;


		public UserCategoryAttribute(StudyType studytype)
		{
			mStudyType = studytype;
		}

		public StudyType StudyType
		{
			get { return mStudyType; }
		}
	}
}
