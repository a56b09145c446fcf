/*
 * Stores one configurable color tied to a property attribute and returns it for every index as a
 * childless leaf; SetValue changes it.
 */
using System;
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal sealed class	ColorConfigValueRef : ColorValueRef, IConfigValueRef
	{
		private PropertyConfigAttribute	mAttr;
		private object			mValue;

		public ColorConfigValueRef (PropertyConfigAttribute pattr, object defaultvalue)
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
			// The type follows the stored object, so it is null when nothing is set.
			get { return (mValue != null) ? mValue.GetType () : null; }
		}

		public override Color? GetColorValue (int index)
		{
			if (mValue != null && mValue is Color)
			{
				return (Color) mValue;
			}

			return null;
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
			// Null and non-Color input is rejected, and true is returned only when the stored
			// value changes, so setting Red over Red returns false.
			if (value == null || !(value is Color))
			{
				return false;
			}
			else if (mValue == null || !mValue.Equals (value))
			{
				mValue = value;
				return true;
			}
			else
				return false;
		}
	}
}
