/*
 * Orders grid rows by a list of data columns, each with its own direction, and lets an optional
 * callback adjust every result. Columns are compared in turn and the first non-zero outcome
 * decides, with nulls placed before values in ascending order. The row id is used only when no
 * columns are given or when two values cannot be compared.
 */
using System;
using System.Collections;

namespace DALLEDEX.T4Grid.GridData
{
	sealed class GroupComparer : IComparer
	{
		int[] mColumnIndicies = new int[0];
		SortDirection[] mSortDirections = new SortDirection[0];
		T4Grid.CustomCompareRowsHandler mCustomComparer;


		public GroupComparer()
		{
		}


		/// <summary>
		/// Sorts with a negative DataIndex are dropped, so a list made only of such sorts falls
		/// back to row id order.
		/// </summary>
		public GroupComparer(RowSort[] sorts, T4Grid.CustomCompareRowsHandler customcomparer)
		{
			ArrayList indexes = new ArrayList();
			ArrayList directions = new ArrayList();
			foreach (RowSort s in sorts)
			{
				if (s.DataIndex >= 0)
				{
					indexes.Add(s.DataIndex);
					directions.Add(s.Direction);
				}
			}
			mColumnIndicies = (int[])indexes.ToArray( typeof(int) );
			mSortDirections = (SortDirection[])directions.ToArray(typeof(SortDirection));
			mCustomComparer = customcomparer;
		}


		public int Compare(Object x, Object y)
		{
			int cmpresult = DoCompare(x, y);
			if (mCustomComparer != null)
			{
				// The callback sees the built-in result and may replace it; arguments that are not
				// IDataRow reach it as null.
				cmpresult = mCustomComparer(x as IDataRow, y as IDataRow, cmpresult, true);
			}
			return cmpresult;
		}


		// Private Methods ///////////////////////////////////////////////////////////

		int DoCompare(Object x, Object y)
		{
			if (x == null || y == null)
			{
				Tracing.ErrorTrace("GroupComparer.Compare(), One or more parameters passed to Compare() are null.");
				return 0;
			}

			// Both arguments must be DataRow instances; these casts throw for any other type.
			DataRow rowx = (DataRow)x;
			DataRow rowy = (DataRow)y;

			int result = 0;

			if (mColumnIndicies.Length == 0)
			{
				// No row sorting, so use rowid
				return rowx.RowId.CompareTo(rowy.RowId);
			}
			for (int i = 0, n = mColumnIndicies.Length; i < n; i++)
			{
				int index = mColumnIndicies[i];
				SortDirection sortdirection = mSortDirections[i];
				IComparable vx = rowx[index] as IComparable;
				IComparable vy = rowy[index] as IComparable;
				if (vx != null && vy != null)
				{
					try
					{
						result = vx.CompareTo(vy);
					}
					catch (ArgumentException)
					{
						// When two values cannot be compared, the row ids decide instead, still
						// honouring this column's direction.
						Tracing.ErrorTrace("GroupComparer.Compare(), IComparer.Compare() failed. Comparing RowId's instead.");
						return rowx.RowId.CompareTo(rowy.RowId) * ((sortdirection == SortDirection.Descending) ? -1 : 1);
					}
				}
				else if (vx == null && vy == null)
				{
					result = 0;
				}
				else if (vx == null && vy != null)
				{
					result = -1;
				}
				else if (vx != null && vy == null)
				{
					result = 1;
				}
				if (result != 0)
				{
					// For example values 5 and 3 give 1, which a descending column turns into -1
					// so the row with 5 sorts first.
					return result * ((sortdirection == SortDirection.Descending) ? -1 : 1);
				}
			}
			// When every column ties, the rows compare equal; no row id tiebreak is applied here.
			return result;
		}
	}
}
