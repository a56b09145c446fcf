namespace DALLEDEX.Plugin.Chart
{
	using System;
	using System.ComponentModel.Composition;

	/// <summary>
	/// This is a helper class used by the MEF framework for composing and 
	/// discovering studies at runtime.
	/// </summary>
	[MetadataAttribute]
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public class ChartStudyAttribute : ExportAttribute
	{
		public string UniqueID { get; }
		public string Mnemonic { get; }
		public string Name { get; }
		public string Description { get; }
		public StudyCategory Category { get; }

		/// <summary>
		/// The MEF export contract is always IChartStudy. An id that is null or empty throws when
		/// the attribute is read.
		/// </summary>
		public ChartStudyAttribute(string id, string mne, string name, string description, StudyCategory category)
			: base(typeof(IChartStudy))
		{
			if (string.IsNullOrEmpty(id))
				throw new ArgumentException("id must not be empty. Ensure id is a globally unique id for this study.");

			this.UniqueID = id;
			this.Mnemonic = mne;
			this.Name = name;
			this.Description = description;
			this.Category = category;
		}
	}
}
