namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Event arguments for when a custom group row style is needed.
	/// </summary>
	public class CustomGroupRowStyleEventArgs : GroupRowEventArgsBase
	{
		private Style mStyle;
		private bool mPrinting;
		
		/// <summary>
		/// The row style is handed in by reference, so handlers change the style the grid is about
		/// to draw with rather than replacing it.
		/// </summary>
		internal CustomGroupRowStyleEventArgs(DALLEDEX.T4Grid.GridData.DataManager mgr, GridRow gridrow, int level, Style style) : base(mgr, gridrow, level)
		{
			mStyle = style;
		}
		
		/// <summary>
		/// Use this overload when printing; the shorter one leaves IsPrinting false.
		/// </summary>
		internal CustomGroupRowStyleEventArgs(DALLEDEX.T4Grid.GridData.DataManager mgr, GridRow gridrow, int level, Style style, bool printing) : base(mgr, gridrow, level)
		{
			mStyle = style;
			mPrinting = printing;
		}
		
		/// <summary>
		/// Gets the Style for the group row.
		/// </summary>
		public Style Style
		{
			get { return mStyle; }
		}
		
		/// <summary>
		/// True if we are rendering for printing.
		/// </summary>
		public bool IsPrinting
		{
			get { return mPrinting; }
		}
	}
}
