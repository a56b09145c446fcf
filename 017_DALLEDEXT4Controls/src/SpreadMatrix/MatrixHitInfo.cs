using System.Drawing;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	///-------------------------------------------------------------------------------------------------
	/// <summary>
	/// Struct to hold information about a hit event in the Matrix Grid
	/// </summary>
	///-------------------------------------------------------------------------------------------------
	public sealed class MatrixHitInfo
	{
		/// <summary>
		/// All fields are readonly, so a hit record cannot change once it has been handed out.
		/// </summary>
		private readonly Point mLocation;
		private readonly int mRow;
		private readonly int mColumn;
		private readonly Rectangle mLogicalBounds;
		private readonly Rectangle mGridCellBounds;
		private readonly Market mMarket;
		private readonly MatrixHitType mHitType;

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="pt">
		/// The hit location, relative to the grid control.</param>
		/// <param name="row">
		/// The actual row in the matrix grid.</param>
		/// <param name="col">
		/// The actual column in the matrix grid.</param>
		/// <param name="logicalbounds">
		/// The logical bounds of the matrix grid item. Used to indicate the bounds of those items with multiple
		/// grid rows in order to identify which grid row was actually hit.</param>
		/// <param name="gridcellbounds">
		/// The row/column bounds of the grid cell. Used to datermine the hit location within the grid cell.</param>
		/// <param name="mkt">
		/// The T4 Market instance for the hit location.</param>
		/// <param name="typ">
		/// The type of hit item that was hit.</param>
		///-------------------------------------------------------------------------------------------------
		internal MatrixHitInfo(Point pt, int row, int col, Rectangle logicalbounds, Rectangle gridcellbounds, Market mkt, MatrixHitType typ)
		{
			this.mLocation = pt;
			this.mRow = row;
			this.mColumn = col;
			this.mLogicalBounds = logicalbounds;
			this.mGridCellBounds = gridcellbounds;
			// The market is stored as given; nothing here checks it, so a hit on a cell with no
			// market can carry null.
			this.mMarket = mkt;
			this.mHitType = typ;
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the hit location, relative to the grid control
		/// </summary>
		///-------------------------------------------------------------------------------------------------
		public Point Location { get { return mLocation; } }


		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the actual row in the matrix grid
		/// </summary>
		///-------------------------------------------------------------------------------------------------
		public int Row { get { return mRow; } }

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the actual column in the matrix grid
		/// </summary>
		///-------------------------------------------------------------------------------------------------
		public int Column { get { return mColumn; } }

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the logical bounds of the matrix grid item
		/// </summary>
		/// <remarks>
		/// This is used to indicate the bounds of a matrix item which spans multiple grid rows and cells in
		/// order to identify which grid row was actually hit. For a matrix item which is a single grid cell,
		/// this is the same as the GridCellBounds.
		/// </remarks>
		///-------------------------------------------------------------------------------------------------
		public Rectangle LogicalBounds { get { return mLogicalBounds; } }

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the row/column bounds of the grid cell
		/// </summary>
		/// <remarks>
		/// This is used to determine the hit location within the grid cell.
		/// </remarks>
		///-------------------------------------------------------------------------------------------------
		public Rectangle GridCellBounds { get { return mGridCellBounds; } }

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the T4 Market instance for the hit location
		/// </summary>
		///-------------------------------------------------------------------------------------------------
		public Market Market { get { return mMarket; } }

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the type of hit item that was hit
		/// </summary>
		///-------------------------------------------------------------------------------------------------
		public MatrixHitType HitType { get { return mHitType; } }
	}
}
