/*
 * Collects grid contents as a list of fixed-width object rows before they are pushed into a T4
 * grid in one pass. Callers place values or matrix items by row and column, and rows grow on
 * demand whenever a higher row index is written. Border calls add sides to existing matrix items
 * or fill empty cells with border-only items. UpdateGrid is meant to be called last: it stamps
 * each row's index into column 0 and adds the rows to the grid in order.
 */
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.APIPlus;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	internal class MatrixBuilder
	{
		public MatrixBuilder(int cols, int rows, IMatrixGridController owner)
		{
			mOwner = owner;
			mCols = cols;
			ExpandRows(rows);
		}

		public void SetCellValue(MatrixItem item)
		{
			// Columns never grow, so an out-of-range column is traced and the write is dropped;
			// rows, by contrast, are added up to the item's row.
			if (item.Column >= mCols)
			{
				Tracing.ErrorTrace("MatrixBuilder.SetCellItem(), Invalid column: {0}. Must be < {1}", item.Column, mCols);
				return;
			}

			if (item.Row >= mRows.Count)
			{
				ExpandRows(item.Row + 1);
			}

			mRows[item.Row][item.Column] = item;
		}

		public void SetCellValue(object val, int row, int col)
		{
			if (col >= mCols)
			{
				Tracing.ErrorTrace("MatrixBuilder.SetCellItem(), Invalid column: {0}. Must be < {1}", col, mCols);
				return;
			}

			if (row >= mRows.Count)
			{
				ExpandRows(row + 1);
			}

			mRows[row][col] = val;
		}

		public void SetBoxBorders(BorderStyle borderStyle, Point start, Point end)
		{
			// Expanding to one row past the box lets the bottom edge also mark the top of the row
			// beneath it, which SetHorizontalBorder only does when that row exists. X is the
			// column and Y the row, so start (1,2) and end (3,4) ensure 6 rows and row 5 gets a
			// top border.
			ExpandRows(start.Y + 2);
			ExpandRows(end.Y + 2);

			SetVerticalBorder(borderStyle, BorderSide.Left, new Range<int>(start.Y, end.Y), start.X);
			SetVerticalBorder(borderStyle, BorderSide.Right, new Range<int>(start.Y, end.Y), end.X);

			SetHorizontalBorder(borderStyle, BorderSide.Top, start.Y, new Range<int>(start.X, end.X));
			SetHorizontalBorder(borderStyle, BorderSide.Bottom, end.Y, new Range<int>(start.X, end.X));
		}

		public void SetVerticalBorder(BorderStyle borderStyle, BorderSide side, Range<int> rowrange, int col)
		{
			for (int i = rowrange.Start; i <= rowrange.End; ++i)
			{
				if (side == BorderSide.Left)
				{
					SetCellBorder(borderStyle, BorderSide.Left, i, col);

					// Adjacent cells share the edge, so the neighbour's opposite side is set too,
					// and the line is drawn whichever of the two cells paints.
					if (col > 0)
					{
						SetCellBorder(borderStyle, BorderSide.Right, i, col - 1);
					}
				}
				else if (side == BorderSide.Right)
				{
					SetCellBorder(borderStyle, BorderSide.Right, i, col);

					if (col < mCols - 1)
					{
						SetCellBorder(borderStyle, BorderSide.Left, i, col + 1);
					}
				}
			}
		}

		public void SetHorizontalBorder(BorderStyle borderStyle, BorderSide side, int row, Range<int> colrange)
		{
			for (int i = colrange.Start; i <= colrange.End; ++i)
			{
				if (side == BorderSide.Top)
				{
					SetCellBorder(borderStyle, BorderSide.Top, row, i);

					if (row > 0)
					{
						SetCellBorder(borderStyle, BorderSide.Bottom, row - 1, i);
					}
				}
				else if (side == BorderSide.Bottom)
				{
					SetCellBorder(borderStyle, BorderSide.Bottom, row, i);

					if (row < mRows.Count - 1)
					{
						SetCellBorder(borderStyle, BorderSide.Top, row + 1, i);
					}
				}
			}
		}

		/// <summary>
		/// Does not expand rows, so row and col must already be in range; a cell holding a plain
		/// value rather than a MatrixItem gets no border.
		/// </summary>
		public void SetCellBorder(BorderStyle borderStyle, BorderSide side, int row, int col)
		{
			// if the cell is empty, create a border-only item for it
			//
			if (mRows[row][col] == null)
			{
				EmptyMatrixItem item = new EmptyMatrixItem(mOwner, row, col);
				item.Borders.Set(borderStyle, side);
				mRows[row][col] = item;
			}
			else
			{
				// if we have a matrix item already, set the border there
				//
				MatrixItem item = mRows[row][col] as MatrixItem;

				if (item != null)
				{
					item.Borders.Set(borderStyle, side);
				}
			}
		}

		public int LastRowWithValue(int col)
		{
			// Scans upward from the last row. Border-only items don't count, so a column holding
			// only borders or nulls yields -1.
			for (int row = mRows.Count - 1; row >= 0; --row)
			{
				if (mRows[row][col] != null && !(mRows[row][col] is EmptyMatrixItem))
				{
					return row;
				}
			}

			return -1;
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Updates the grid control with all of the collected rows
		/// </summary>
		/// <param name="grid">
		/// The T4 grid.</param>
		///-------------------------------------------------------------------------------------------------
		public void UpdateGrid(T4Grid.T4Grid grid)
		{
			for (int row = 0; row < mRows.Count; ++row)
			{
				// Column 0 is overwritten with the row index, so anything placed there is replaced
				// before the row reaches the grid.
				mRows[row][0] = row;
				grid.AddRow(mRows[row]);
			}
		}

		private void ExpandRows(int nrows)
		{
			for (int i = mRows.Count; i < nrows; ++i)
			{
				object[] row = new object[mCols];
				mRows.Add(row);
			}
		}

		private int mCols;
		private IMatrixGridController mOwner;
		private List<object[]> mRows = new List<object[]>();
	}
}
