namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Event arguments for CustomRowStyle events.
	/// </summary>
	public class CustomRowStyleEventArgs : System.EventArgs
	{
		private GridRow mGridRow;
		private Style mStyle;
		private bool mPrinting;
		
		/// <summary>
		/// This overload leaves IsPrinting false; printing callers must use the three-argument
		/// form.
		/// </summary>
		internal CustomRowStyleEventArgs(GridRow gridrow, Style style)
		{
			mGridRow = gridrow;
			mStyle = style;
		}
		
		/// <summary>
		/// The Style passed in is the one the grid will render with, so handler changes to it take
		/// effect for this row.
		/// </summary>
		internal CustomRowStyleEventArgs(GridRow gridrow, Style style, bool printing)
		{
			mGridRow = gridrow;
			mStyle = style;
			mPrinting = printing;
		}
		
		/// <summary>
		/// The grid row being rendered.
		/// </summary>
		public GridRow Row
		{
			get { return mGridRow; }
		}
		
		/// <summary>
		/// Contains the Style that will be used to render this row.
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
