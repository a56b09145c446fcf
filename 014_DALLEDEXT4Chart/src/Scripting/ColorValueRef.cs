/*
 * Base for color nodes: it reports Color as the type and forwards the untyped GetValue to
 * GetColorValue.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal abstract class ColorValueRef : ValueRef
	{
		public override Type Type
		{
			get { return typeof(Color); }
		}

		public override object GetValue (int index)
		{
			return GetColorValue (index);
		}
	}
}
