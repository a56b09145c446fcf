/*
 * Holds an optional width and height for layout sizing, where a null value means the size along
 * that axis is not known yet.
 */
#region Imports


#endregion

namespace DALLEDEX.T4Chart.ComparativeChart.Chart.Layout
{
	internal class Extent
	{
		#region Public Data
	
		public float? WidthExtent = null;
		public float? HeightExtent = null;
	
		/// <summary>
		/// Empty is one shared instance with public, writable fields, so a change made through it
		/// is seen by every user of Empty.
		/// </summary>
		public static readonly Extent Empty = new Extent();

		#endregion
		#region Constructors

		public Extent()
		{
		}

		public Extent(float? width, float? height)
		{
			if (width != null) WidthExtent = width;
			if (height != null) HeightExtent = height;
		}

		/// <summary>
		/// Each int is converted to float, and a null argument leaves that axis null.
		/// </summary>
		public Extent(int? width, int? height)
		{
			if (width != null) WidthExtent = (float)width.Value;
			if (height != null) HeightExtent = (float)height.Value;
		}

		#endregion
		#region Public Methods

		public override string ToString()
		{
			// A missing axis prints as "?", so width 120 with no height gives "(120 x ?)".
			return string.Format("({0} x {1})", 
				(WidthExtent != null) ? (WidthExtent.ToString()) : ("?"), 
				(HeightExtent != null) ? (HeightExtent.ToString()) : ("?"));
		}

		#endregion
	}
}
