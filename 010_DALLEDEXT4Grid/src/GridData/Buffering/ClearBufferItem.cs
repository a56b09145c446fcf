namespace DALLEDEX.T4Grid.GridData.Buffering
{
	/// <summary>
	/// IBufferItem that represents a clear operation through the IGridData interface.
	/// </summary>
	
	internal sealed class ClearBufferItem : IBufferItem
	{
		private bool mVoided;

		//---------------------
		// ClearBufferItem
		//---------------------
		public ClearBufferItem()
		{
		}

		//---------------------
		// ToString
		//---------------------
		public override string ToString()
		{
			return "ClearBufferItem";
		}

		//---------------------
		// Execute
		//---------------------
		public void Execute(DataManager mgr)
		{
			// Replays the clear; items queued before it are still run first, in queue order.
			mgr.BufferedClearRows();
		}

		//---------------------
		// RowId
		//---------------------
		public uint RowId { get { return 0; } }
		
		//---------------------
		// VoidItem
		//---------------------
		public void VoidItem()
		{
			// Voiding only sets a flag; Execute does not check it, so the caller must skip voided
			// items.
			mVoided = true;
		}

		//---------------------
		// Voided
		//---------------------
		public bool Voided { get { return mVoided; } }
	}
}
