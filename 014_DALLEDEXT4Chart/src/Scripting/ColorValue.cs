using System.Drawing;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal sealed class ColorValue : ColorValueRef
	{
		/// <summary>
		/// Constant value used to indicate an unspecified color, meaning it needs to come from inheritance.
		/// </summary>
		public static readonly ColorValue Empty;

		/// <summary>
		/// Empty holds a null colour, so reads from it always return null.
		/// </summary>
		static ColorValue ()
		{
			Empty = new ColorValue (null);
		}

		private Color? mColor = null;

		public ColorValue (Color? val)
		{
			mColor = val;
		}

		public override ValueRef[] Children
		{
			get { return new ValueRef[0]; }
		}

		/// <summary>
		/// Same colour for every index.
		/// </summary>
		public override Color? GetColorValue (int index)
		{
			return mColor;
		}
	}
}
