/*
 * Holds one buffered row removal: the row captured at construction is passed to
 * DataManager.BufferedRemoveRow when Execute runs. VoidItem only sets a flag that Voided reports;
 * Execute does not read it.
 */
namespace DALLEDEX.T4Grid.GridData.Buffering
{
	/// <summary>
	/// IBufferItem that represents a removal through the IEditingGridData interface.
	/// </summary>
	
	internal sealed class RemoveBufferItem : IBufferItem
	{
		private IDataRow mRow;
		private bool mVoided;

		//---------------------
		// RemoveBufferItem
		//---------------------
		public RemoveBufferItem(IDataRow row)
		{
			mRow = row;
		}

		//---------------------
		// ToString
		//---------------------
		public override string ToString()
		{
			// Shows the row's first cell and its RowId, for diagnostics.
			return string.Format("RemoveBufferItem: {0}   {1}", mRow[0], mRow.RowId);
		}

		//---------------------
		// Execute
		//---------------------
		public void Execute(DataManager mgr)
		{
			mgr.BufferedRemoveRow(mRow);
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
