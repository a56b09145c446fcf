/*
 * Holds a buffered update to one row in one of three forms: a whole row of values, values for
 * listed column indices, or an IGridDataObject. MergeUpdate folds a later update to the same row
 * into this one. Execute picks the DataManager overload that matches the stored form, and the data
 * object takes priority.
 */
namespace DALLEDEX.T4Grid.GridData.Buffering
{
	/// <summary>
	/// IBufferItem that represents an update through the IEditingGridData interface.
	/// </summary>
	
	internal sealed class UpdateBufferItem : IBufferItem
	{
		private IDataRow mRow;
		private object[] mRowData;
		/// <summary>
		/// Null means mRowData covers the entire row; otherwise mRowData[i] is the value for column
		/// mRowIndicies[i].
		/// </summary>
		private int[] mRowIndicies;
		private IGridDataObject mDataObject;
		private bool mVoided;

		//---------------------
		// UpdateBufferItem
		//---------------------
		public UpdateBufferItem(IDataRow row, object[] rowdata)
		{
			mRow = row;
			mRowData = rowdata;
			mRowIndicies = null;
		}

		//---------------------
		// UpdateBufferItem
		//---------------------
		public UpdateBufferItem(
			IDataRow row,
			int[] dataindicies,
			object[] rowdata)
		{
			mRow = row;
			mRowData = rowdata;
			mRowIndicies = dataindicies;
		}
		
		//---------------------
		// UpdateBufferItem
		//---------------------
		public UpdateBufferItem(IDataRow row, IGridDataObject dataobject)
		{
			mRow = row;
			mDataObject = dataobject;
		}
	

		//---------------------
		// ToString
		//---------------------
		public override string ToString()
		{
			return string.Format("UpdateBufferItem: {0}   {1}", mRow[0], mRow.RowId);
		}

		
		//---------------------
		// MergeUpdate
		//---------------------
		public void MergeUpdate(UpdateBufferItem newitem)
		{
			if (newitem.mRowIndicies == null)
			{
				//
				// indicies null means entire row
				//
				mRowIndicies = null;
				// The newer update covers the entire row, so it replaces everything held here.
				mRowData = newitem.mRowData;
				return;
			}
			
			if (mRowIndicies == null)
			{
				//
				// this item already contains entire row, just update the changes
				//
				for (int i = 0; i < newitem.mRowIndicies.Length; i++)
				{
					// Writes the changed cells into this item's full-row array: with new indices
					// [2] and data [x], column 2 becomes x.
					mRowData[newitem.mRowIndicies[i]] = newitem.mRowData[i];
				}
				return;
			}

			bool useitem;
			// Index lists that match position by position let the newer arrays replace these
			// outright. [1,3] against [3,1] does not match and falls through to concatenation.
			if (newitem.mRowIndicies.Length == mRowIndicies.Length)
			{
				//
				// check the indicies
				//
				useitem = true;
				for (int i = 0; i < newitem.mRowIndicies.Length; i++)
				{
					if (mRowIndicies[i] != newitem.mRowIndicies[i])
					{
						useitem = false;
						break;
					}
				}

				if (useitem)
				{
					mRowIndicies = newitem.mRowIndicies;
					mRowData = newitem.mRowData;
					return;
				}
			}

			//
			// index arrays differ, merge them manually
			//
			int datalen = mRowIndicies.Length + newitem.mRowIndicies.Length;
			// Joins the old entries and then the new ones without removing duplicates: old
			// [1,3]/[a,b] plus new [3,5]/[c,d] gives [1,3,3,5]/[a,b,c,d].
			int[] datainds = new int[datalen];
			object[] data = new object[datalen];
			
			int count = 0;
			for (int i = 0; i < mRowIndicies.Length; i++)
			{
				datainds[count] = mRowIndicies[i];
				data[count] = mRowData[i];
				count++;
			}
			for (int i = 0; i < newitem.mRowIndicies.Length; i++)
			{
				datainds[count] = newitem.mRowIndicies[i];
				data[count] = newitem.mRowData[i];
				count++;
			}

			mRowIndicies = datainds;
			mRowData = data;
		}
		
		
		//---------------------
		// Execute
		//---------------------
		public void Execute(DataManager mgr)
		{
			if (mDataObject != null)
			{
				mgr.BufferedUpdateRow(mRow, mDataObject);
				return;
			}
			
			// A whole-row update and a partial one go to different BufferedUpdateRow overloads.
			if (mRowIndicies == null)
				mgr.BufferedUpdateRow(mRow, mRowData);
			else
				mgr.BufferedUpdateRow(mRow, mRowIndicies, mRowData);
		}
		
		//---------------------
		// RowId
		//---------------------
		public uint RowId { get { return mRow.RowId; } }
		
		//---------------------
		// VoidItem
		//---------------------
		public void VoidItem()
		{
			mVoided = true;
		}

		//---------------------
		// Voided
		//---------------------
		public bool Voided { get { return mVoided; } }

		//---------------------
		// Partial
		//---------------------
		public bool Partial { get { return mRowIndicies != null; } }
	}
}
