using System;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal abstract class BoolValueRef : ValueRef
	{
		public override Type Type
		{
			get { return typeof (bool); }
		}

		/// <summary>
		/// Boxes the nullable result, so a null bool comes back as a null object.
		/// </summary>
		public override object GetValue (int index)
		{
			return GetBoolValue (index);
		}
	}
}
