
/*
 * Holds one fixed nullable bool as a childless leaf value, with shared True and False instances.
 */
namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal sealed class	BoolValue : BoolValueRef
	{
		#region Static Interface

		public static readonly	BoolValue	True;
		public static readonly	BoolValue	False;

		static BoolValue ()
		{
			True = new BoolValue (true);
			False = new BoolValue (false);
		}
		#endregion

		private bool?	mValue;

		public BoolValue (bool? val)
		{
			mValue = val;
		}

		public override ValueRef[] Children
		{
			get { return new ValueRef[0]; }
		}

		/// <summary>
		/// The index is ignored, so every row gets the same value, including null.
		/// </summary>
		public override bool? GetBoolValue (int index)
		{
			return mValue;
		}
	}
}
