namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Event Arguments for the DataFlushComplete event.
	/// </summary>
	public class DataFlushCompleteEventArgs : System.EventArgs
	{
		/// <summary>
		/// Contains the number of UpdateRow calls converted to performance in the last flush.
		/// </summary>
		public readonly int RowUpdates;
		
		/// <summary>
		/// Contains the number of AddRow calls that were converted to performance in the last flush.
		/// </summary>
		public readonly int RowAdds;
		
		/// <summary>
		/// Contains the number of RemoveRow calls that were converted to performance in the last flush.
		/// </summary>
		public readonly int RowRemoves;
		
		/// <summary>
		/// The counts are captured once at construction and are read-only, so they describe only
		/// the flush that raised the event.
		/// </summary>
		internal DataFlushCompleteEventArgs(int updates, int adds, int removes)
		{
			RowUpdates = updates;
			RowAdds = adds;
			RowRemoves = removes;
		}
	}
}
