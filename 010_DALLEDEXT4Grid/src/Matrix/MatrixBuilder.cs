/*
 * Collects cell values into a row-by-column table that can grow unevenly, then writes it into a
 * T4Grid in one step. The SetCellValue calls store raw values or CellItem objects and widen the
 * column count, while border calls are only queued as actions. UpdateGrid clears the grid, runs
 * the queued border actions against the final table, pads each row to the widest column count,
 * then adds the rows and numbered columns. Each border is written to both cells sharing the edge,
 * creating empty cells where no value was set.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.T4Grid.Types;

using T4Grid = DALLEDEX.T4Grid.T4Grid;

namespace DALLEDEX.T4Grid.Matrix
{
	/// <summary>
	/// This class is intended to simplify the initialization of a grid with data that does not consist of records with a uniform number of columns each.<br></br>
	/// That format is common when doing input and output with spreadsheet grids. E.g. An income statement where there's a line item per grid row, but rows 
	/// each may have a variable number of columns where each column contains a value (similar to a table).<br></br>
	/// It also allows for formatting cells by applying borders to arbitrary cells or cell groups (box format).
	/// </summary>
	public class MatrixBuilder
	{
		private int mColCount;
		/// <summary>
		/// Each row is a list of raw values or CellItem objects; cells never set stay null until
		/// padded.
		/// </summary>
		private List<List<object>> mRows = new List<List<object>>();
		/// <summary>
		/// Border calls are queued here so they act on the table as it stands at UpdateGrid,
		/// including rows and columns added after the call.
		/// </summary>
		private List<Action> mDeferredBorderActions = new List<Action>();
		private Dictionary<int, string> mColumnIDs = new Dictionary<int, string>();

		public MatrixBuilder()
		{
		}

		/// <summary>
		/// ids[0] names column 0 and so on; ids already set for indexes past the end of the list
		/// stay as they were.
		/// </summary>
		public void SetColumnIDs(IList<string> ids)
		{
			for (int i = 0; i < ids.Count; i++)
				mColumnIDs[i] = ids[i];
		}

		public void SetColumnID(int colidx, string id)
		{
			mColumnIDs[colidx] = id;
		}

		public void SetCellValue(CellItem item)
		{
			// The item's own Row and Column decide where it goes; any value already there is
			// replaced.
			ExpandRowData(item.Row, item.Column);
			mRows[item.Row][item.Column] = item;
			this.mColCount = Math.Max(this.mColCount, item.Column + 1);
		}

		public void SetCellValue(object val, int row, int col)
		{
			ExpandRowData(row, col);
			mRows[row][col] = val;
			mColCount = Math.Max(mColCount, col + 1);
		}

		public void SetBoxBorders(BorderStyle borderStyle, int startRow, int startCol, int endRow, int endCol)
		{
			mDeferredBorderActions.Add(() => SetBoxBordersD(borderStyle, startRow, startCol, endRow, endCol));
		}

		public void SetVerticalBorder(BorderStyle borderStyle, BorderSide side, Range<int> rowrange, int col)
		{
			mDeferredBorderActions.Add(() => SetVerticalBorderD(borderStyle, side, rowrange, col));
		}

		public void SetHorizontalBorder(BorderStyle borderStyle, BorderSide side, int row, Range<int> colrange)
		{
			mDeferredBorderActions.Add(() => SetHorizontalBorderD(borderStyle, side, row, colrange));
		}

		public void SetCellBorder(BorderStyle borderStyle, BorderSide side, int row, int col)
		{
			mDeferredBorderActions.Add(() => SetCellBorderD(borderStyle, side, row, col));
		}

		#region Helper functions

		/// <summary>
		/// Grows the table so (row, col) exists: missing rows are added empty and this row is
		/// filled with nulls up to col. Other rows stay shorter until UpdateGrid pads them.
		/// </summary>
		private void ExpandRowData(int row, int col)
		{
			mColCount = Math.Max(mColCount, col + 1);
			while (mRows.Count - 1 < row) mRows.Add(new List<object>());

			List<object> rowdata = mRows[row];
			while (rowdata.Count - 1 < col) rowdata.Add(null);
		}

		private void SetBoxBordersD(BorderStyle borderStyle, int startRow, int startCol, int endRow, int endCol)
		{
			try
			{
				this.SetVerticalBorderD(borderStyle, BorderSide.Left, new Range<int>(startRow, endRow), startCol);
				this.SetVerticalBorderD(borderStyle, BorderSide.Right, new Range<int>(startRow, endRow), endCol);
				this.SetHorizontalBorderD(borderStyle, BorderSide.Top, startRow, new Range<int>(startCol, endCol));
				this.SetHorizontalBorderD(borderStyle, BorderSide.Bottom, endRow, new Range<int>(startCol, endCol));
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("MatrixBuilder.SetBoxBordersD(), ({0}, {1}) - ({2}, {3}), rows: {4}, cols: {5}, Error: {6}", startCol, startRow, endCol, endRow, mRows.Count, mColCount + 1, e);
			}
		}

		private void SetVerticalBorderD(BorderStyle borderStyle, BorderSide side, Range<int> rowrange, int col)
		{
			// An empty row range means every row in the table when the action runs, e.g. 0..4 for
			// five rows.
			if (rowrange.IsEmpty) rowrange = new Range<int>(0, mRows.Count - 1);
			for (int row = rowrange.Start; row <= rowrange.End; row++)
			{
				if ((side & BorderSide.Left) == BorderSide.Left) SetCellBorderD(borderStyle, BorderSide.Left, row, col);
				if ((side & BorderSide.Right) == BorderSide.Right) SetCellBorderD(borderStyle, BorderSide.Right, row, col);
			}
		}

		private void SetHorizontalBorderD(BorderStyle borderStyle, BorderSide side, int row, Range<int> colrange)
		{
			// Likewise an empty column range covers columns 0 to mColCount - 1.
			if (colrange.IsEmpty) colrange = new Range<int>(0, this.mColCount - 1);
			for (int col = colrange.Start; col <= colrange.End; col++)
			{
				if ((side & BorderSide.Top) == BorderSide.Top) SetCellBorderD(borderStyle, BorderSide.Top, row, col);
				if ((side & BorderSide.Bottom) == BorderSide.Bottom) SetCellBorderD(borderStyle, BorderSide.Bottom, row, col);
			}
		}

		/// <summary>
		/// Sets the border on the cell and mirrors it onto the neighbour across that edge, e.g. Top
		/// at (3, 2) also sets Bottom at (2, 2). At the first or last row or column there is no
		/// neighbour, so only the cell itself is set.
		/// </summary>
		private void SetCellBorderD(BorderStyle borderStyle, BorderSide side, int row, int col)
		{
			if ((side & BorderSide.Top) == BorderSide.Top)
			{
				if (row > 0) SetCellBorderDirect(borderStyle, BorderSide.Bottom, row - 1, col);
				SetCellBorderDirect(borderStyle, BorderSide.Top, row, col);
			}
			if ((side & BorderSide.Bottom) == BorderSide.Bottom)
			{
				if (row < this.mRows.Count - 1) SetCellBorderDirect(borderStyle, BorderSide.Top, row + 1, col);
				SetCellBorderDirect(borderStyle, BorderSide.Bottom, row, col);
			}
			if ((side & BorderSide.Left) == BorderSide.Left)
			{
				if (col > 0) SetCellBorderDirect(borderStyle, BorderSide.Right, row, col - 1);
				SetCellBorderDirect(borderStyle, BorderSide.Left, row, col);
			}
			if ((side & BorderSide.Right) == BorderSide.Right)
			{
				if (col < this.mColCount - 1) SetCellBorderDirect(borderStyle, BorderSide.Left, row, col + 1);
				SetCellBorderDirect(borderStyle, BorderSide.Right, row, col);
			}
		}

		private void SetCellBorderDirect(BorderStyle borderStyle, BorderSide side, int row, int col)
		{
			ExpandRowData(row, col);
			// A position with no value gets a CellEmptyItem so the border has an object to be
			// stored on.
			if (mRows[row][col] == null)
			{
				CellEmptyItem cell = new CellEmptyItem(row, col);
				cell.Borders.Set(borderStyle, side);
				mRows[row][col] = cell;
				return;
			}

			// A value that is not a CellItem has no Borders, so it is left as it is and the border
			// is not applied.
			CellItem existingCell = mRows[row][col] as CellItem;
			if (existingCell != null)
			{
				existingCell.Borders.Set(borderStyle, side);
				return;
			}
		}

		#endregion

		public void UpdateGrid(T4Grid grid)
		{
			grid.Rows.Clear();
			grid.ClearColumns();

			// Borders are applied before rows are added so the grid receives the cells with their
			// borders set; the queue is then emptied so a later UpdateGrid does not apply them
			// again.
			mDeferredBorderActions.ForEach(a => a());
			mDeferredBorderActions.Clear();

			for (int rowidx = 0; rowidx < mRows.Count; rowidx++)
			{
				// Pads each row to mColCount so every array passed to AddRow has the same length,
				// e.g. a row holding 2 values in a 5-column table gets 3 nulls.
				ExpandRowData(rowidx, mColCount - 1);
				grid.AddRow(mRows[rowidx].ToArray());
			}

			var columns = new List<GridColumn>();
			for (int i = 0; i < mColCount; i++)
			{
				string id;
				// A column with no id set uses its index as text, e.g. "3".
				if (!mColumnIDs.TryGetValue(i, out id)) id = i.ToString();
				GridColumn col = new GridColumn(id, i.ToString(), i, FormatType.None, string.Empty, true, 150);
				columns.Add(col);
			}
			grid.AddColumns(columns.ToArray());
		}

	}


}
