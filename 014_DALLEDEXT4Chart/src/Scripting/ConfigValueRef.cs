/*
 * Stores one configurable value of any type tied to a property attribute, returns it unchanged for
 * every index and replaces it through SetValue.
 */
using System;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal sealed class	ConfigValueRef : ValueRef, IConfigValueRef
	{
		private PropertyConfigAttribute	mAttr;
		private object			mValue;

		public ConfigValueRef (PropertyConfigAttribute pattr, object defaultvalue)
		{
			mAttr = pattr;
			mValue = defaultvalue;
		}

		public override ValueRef[] Children
		{
			get { return new ValueRef[0]; }
		}

		public override Type Type
		{
			get { return (mValue != null) ? mValue.GetType () : null; }
		}

		public override object GetValue (int index)
		{
			return mValue;
		}

		public PropertyConfigAttribute Attr
		{
			get { return mAttr; }
		}

		public object GetValue ()
		{
			return mValue;
		}

		public bool SetValue (object value)
		{
			// Null is rejected, so a value that has been set cannot be cleared; true is returned
			// only when object.Equals finds the new value different.
			if (value == null)
			{
				return false;
			}
			else if (!object.Equals (mValue, value))
			{
				mValue = value;
				return true;
			}
			else
				return false;
		}
	}
}
