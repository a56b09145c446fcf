/*
 * Holds a buffered update for grouped rows, given either as column indices with values at a group
 * level or as an IGridDataObject. Execute forwards it to the matching
 * DataManager.BufferedUpdateGroupRows overload, using the data object when one was given.
 */
namespace DALLEDEX.T4Grid.GridData.Buffering
{
	/// <summary>
	/// IBufferItem that represents an update of grouped rows through the IEditingGridData interface.
	/// </summary>
	
	internal sealed class UpdateGroupBufferItem : IBufferItem
	{
		private IDataRow mRow;
		private object[] mRowData;
		private int[] mRowIndicies;
		private IGridDataObject mDataObject;
		/// <summary>
		/// Only the indexed constructor sets this. The data-object form leaves it at 0, and Execute
		/// does not pass it in that case.
		/// </summary>
		private int mGroupLevel;
		private bool mVoided;

		//---------------------
		// UpdateGroupBufferItem
		//---------------------
		public UpdateGroupBufferItem(
			IDataRow row,
			int[] dataindicies,
			object[] rowdata,
			int grouplevel)
		{
			mRow = row;
			mRowData = rowdata;
			mRowIndicies = dataindicies;
			mGroupLevel = grouplevel;
		}

		//---------------------
		// UpdateGroupBufferItem
		//---------------------
		public UpdateGroupBufferItem(IDataRow row, IGridDataObject dataobject)
		{
			mRow = row;
			mDataObject = dataobject;
		}
		
	

		//---------------------
		// ToString
		//---------------------
		public override string ToString()
		{
			// Unlike the other buffer items, this shows only the first cell, without the RowId.
			return string.Format("UpdateGroupBufferItem: {0}", mRow[0]);
		}


		//---------------------
		// Execute
		//---------------------
		public void Execute(DataManager mgr)
		{
			if (mDataObject != null)
			{
				mgr.BufferedUpdateGroupRows(mRow, mDataObject);
				return;
			}
			
			mgr.BufferedUpdateGroupRows(mRow, mRowIndicies, mRowData, mGroupLevel);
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
	}
}
