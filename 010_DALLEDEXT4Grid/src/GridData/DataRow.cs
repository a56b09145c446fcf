/*
 * Holds one grid row: its id, height, a field container and grouping and sort bookkeeping. One
 * integer indexer exposes all of them: non-negative indexes read data fields and negative
 * GridDataIndex values read the bookkeeping. Row identity is the id alone, so Equals and
 * GetHashCode ignore data and height. ArrayData adapts a plain object array to IGridDataObject
 * with bounds-checked access, and each row also serves as a single-item tree entry.
 */
using System;
using System.Text;
using DALLEDEX.T4Grid.GridData.SortedCollection;

namespace DALLEDEX.T4Grid.GridData
{
	class DataRow : IDataRow, ITreeItem
	{
		uint mRowId;
		IGridDataObject mRowData;
		int mRowHeight;

		int mGroupedHeight;
		/// <summary>
		/// Rows start hidden (false) until IsVisible is set.
		/// </summary>
		bool mIsVisible;
		int mStartsGroup = -1;
		int mManualSortIndex = Int32.MaxValue;


		public DataRow(uint rowid, object[] data, int height)
		{
			mRowId = rowid;
			// A null array becomes an empty field list inside ArrayData, so the row reports zero
			// fields instead of failing.
			mRowData = new ArrayData(data);
			mRowHeight = height;
		}


		public DataRow(uint rowid, IGridDataObject dataobject, int height)
		{
			mRowId = rowid;
			mRowData = dataobject;
			mRowHeight = height;
		}


		/// <summary>
		/// Two rows are equal when their ids match, even if their data differs; any non-DataRow,
		/// including null, is unequal.
		/// </summary>
		public override bool Equals(object obj)
		{
			DataRow row = obj as DataRow;
			if (row == null)
			{
				return false;
			}
			return mRowId == row.mRowId;
		}


		public override int GetHashCode()
		{
			return mRowId.GetHashCode();
		}


		/// <summary>
		/// Produces e.g. "ID: 7, { 0: a, 1: b }" for id 7 with fields a and b, reading through
		/// RowData so any field container prints the same way.
		/// </summary>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendFormat("ID: {0}, ", mRowId);
			sb.Append("{ ");
			for (int i = 0; i < RowData.FieldCount; i++)
			{
				if (i > 0)
				{
					sb.Append(", ");
				}
				sb.AppendFormat("{0}: {1}", i, RowData[i]);
			}
			sb.Append(" }");
			return sb.ToString();
		}


		public class ArrayData : IGridDataObject
		{
			object[] mRowData;


			public ArrayData(object[] data)
			{
				if (data == null)
				{
					mRowData = new object[0];
					return;
				}

				// Keeps the caller's array rather than a copy, so later writes through either side
				// are seen by the other.
				mRowData = data;
			}

			public object this[int index]
			{
				get
				{
					// Out-of-range reads yield null and out-of-range writes are ignored, so
					// callers get no index exception from this container.
					if (index < 0 || index >= mRowData.Length)
					{
						return null;
					}
					return mRowData[index];
				}
				set
				{
					if (index < 0 || index >= mRowData.Length)
					{
						return;
					}
					mRowData[index] = value;
				}
			}

			public int FieldCount
			{
				get { return mRowData.Length; }
			}


			public void UpdateData(IGridDataObject dataobject)
			{
			}
		}

		// Public Properties ///////////////////////////////////////////////////////

		#region Public Properties #####################################

		// Row Id

		public uint RowId
		{
			get { return mRowId; }
			// Equals and GetHashCode use this id, so a row held in a hashed collection must be
			// taken out before its id changes.
			set { mRowId = value; }
		}


		// Row Height

		public int Height
		{
			get { return mRowHeight; }
			set { mRowHeight = value; }
		}


		// Data Value

		public object this[int dataindex]
		{
			get
			{
				// Negative indexes never reach the data fields: they select row bookkeeping, and
				// RowObject or any unlisted negative gives null.
				if (dataindex < 0)
				{
					switch (dataindex)
					{
						case GridDataIndex.RowId:
							{
								return mRowId;
							}
						case GridDataIndex.Height:
							{
								return mRowHeight;
							}
						case GridDataIndex.StartsGroup:
							{
								return mStartsGroup;
							}
						case GridDataIndex.GroupedHeight:
							{
								return mGroupedHeight;
							}
						case GridDataIndex.RowObject:
							{
								return null;
							}
						case GridDataIndex.ManualSortIndex:
							{
								return mManualSortIndex;
							}
						default:
							return null;
					}
				}
				// Indexes past the last field give null, the same bounds rule ArrayData applies.
				if (dataindex >= mRowData.FieldCount)
				{
					return null;
				}
				return mRowData[dataindex];
			}
		}


		// Row data

		public IGridDataObject RowData
		{
			get { return mRowData; }
			set { mRowData = value; }
		}


		// Row Visibility

		public bool IsVisible
		{
			get { return mIsVisible; }
			set { mIsVisible = value; }
		}


		// Grouping

		public int StartsGroup
		{
			get { return mStartsGroup; }
			set { mStartsGroup = value; }
		}

		public int GroupedHeight
		{
			get { return mGroupedHeight; }
			set { mGroupedHeight = value; }
		}


		// Row Sort

		public int ManualSortIndex
		{
			get { return mManualSortIndex; }
			set { mManualSortIndex = value; }
		}


		#endregion

		#region ITreeItem Member //////////////////////////////////

		public uint ItemId
		{
			get { return mRowId; }
		}


		public int ItemCount
		{
			get { return 1; }
		}

		public int ItemHeight
		{
			get { return mRowHeight; }
		}

		#endregion
	}
}
