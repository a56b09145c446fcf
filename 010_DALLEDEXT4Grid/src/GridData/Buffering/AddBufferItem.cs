/*
 * Holds one buffered row addition: the row is captured at construction and passed to
 * DataManager.BufferedAddRow when Execute runs. VoidItem only sets a flag that Voided reports;
 * Execute does not read it.
 */
namespace DALLEDEX.T4Grid.GridData.Buffering
{
	/// <summary>
	/// IBufferItem that represents an addition through the IEditingGridData interface.
	/// </summary>
	
	internal sealed class AddBufferItem : IBufferItem
	{
		private IDataRow mRow;
		private bool mVoided;
	

		//---------------------
		// AddBufferItem
		//---------------------
		public AddBufferItem(IDataRow row)
		{
			mRow = row;
		}


		//---------------------
		// ToString
		//---------------------
		public override string ToString()
		{
			// Shows the row's first cell and its RowId, for diagnostics.
			return string.Format("AddBufferItem: {0}  {1}", mRow[0], mRow.RowId);
		}

		//---------------------
		// Execute
		//---------------------
		public void Execute(DataManager mgr)
		{
			mgr.BufferedAddRow(mRow);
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
