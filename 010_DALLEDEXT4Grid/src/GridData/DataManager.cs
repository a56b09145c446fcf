using System;
using System.Collections;
using System.Collections.Generic;

using DALLEDEX.T4Grid.GridData.Buffering;
using DALLEDEX.T4Grid.GridData.SortedCollection;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.GridData {
	/// <summary>
	/// Summary description for DataManager.
	/// </summary>
	internal class DataManager {

		//========================================================================
		// Private Member Variables
		//========================================================================
		private T4Grid						mGrid;
		/// <summary>
		/// Producers enqueue added, updated and removed rows here, and FlushBuffer drains and
		/// applies them in one pass on the grid's update cycle.
		/// </summary>
		private LockFreeQueue				mDataQueue				= new LockFreeQueue();
		/// <summary>
		/// Holds every row, filtered or not. PruneMethod.FirstAdded and LastAdded take its first
		/// and last rows, so its comparer order stands for insertion order.
		/// </summary>
		private IDisplayRowCollection		mGridRows				= new TreeSet(new RowComparer());
		/// <summary>
		/// Holds only rows that passed the filter. ReSort rebuilds it with a comparer made from the
		/// grouping and sort columns, so its order is the on-screen order.
		/// </summary>
		private IDisplayRowCollection		mDisplayRows			= new TreeSet(new RowComparer());
		private IRowFilter					mRowFilter				= null;
		/// <summary>
		/// Maps the find-column value (or the RowId when mFindIndex is negative) to its row. Its
		/// SyncRoot is the lock shared by the producer-side add, remove, index and batch methods.
		/// </summary>
		private Hashtable					mIndexedRows;
		/// <summary>
		/// A negative value means no key column. Rows are then keyed by RowId, and lookups by value
		/// (FindRow, RemoveRow by data) are refused.
		/// </summary>
		private int							mFindIndex				= -1;
		/// <summary>
		/// The next RowId to assign. It only grows, and AddRow throws once it reaches
		/// UInt32.MaxValue.
		/// </summary>
		private uint						mLastRowId				= 0;
		private GridColumn[]				mCurrentSort			= new GridColumn[0];
		private Grouping					mGrouping				= new Grouping();
		/// <summary>
		/// Nesting depth of BeginSort/EndSort. While it is above zero, setters store their new
		/// state but skip ReSort.
		/// </summary>
		private int							mBeginSortCounter		= 0;
		/// <summary>
		/// Volatile because producers set it under the lock while FlushBuffer reads it without one.
		/// </summary>
		private volatile bool				mBatching				= false;
		/// <summary>
		/// Rows touched by batched updates during one flush, keyed by RowId so a row touched
		/// several times is re-added and announced once.
		/// </summary>
		private Dictionary<uint, IDataRow>	mPendingRows			= new Dictionary<uint, IDataRow>();


		//========================================================================
		// Constructors
		//========================================================================
		/// <summary>
		/// Class constructor
		/// </summary>
		/// <param name="grid">Reference to the datagrid object.</param>
		public DataManager(T4Grid grid) {

			mIndexedRows = new Hashtable();
			mGrid = grid;
		}


		#region Public Properties

		//========================================================================
		// Public Properties
		//========================================================================


		/// <summary>
		/// Returns the grid that owns this collection.
		/// </summary>
		public T4Grid Grid {
			get { return mGrid; }
		}


		/// <summary>
		/// Returns an IEnumerable collection of rows containing all the data rows
		/// regardless of whether the row has been filtered out.
		/// </summary>
		public IDisplayRowCollection GridRows {
			get { return mGridRows; }
		}


		/// <summary>
		/// Returns an IEnumerable collection of rows containing the visible rows.
		/// </summary>
		public IDisplayRowCollection DisplayRows {
			get { return mDisplayRows; }
		}


		/// <summary>
		/// Returns the number of visible rows in the display collection.
		/// </summary>
		public int VisibleRowCount {
			get { return mDisplayRows.RowCount; }
		}
		

		/// <summary>
		/// Returns the number of rows in the collection.
		/// </summary>
		public int RowCount {
			get { return mGridRows.RowCount; }
		}


		/// <summary>
		/// Returns the sum of all the row heights of the display rows.
		/// </summary>
		public int TotalVisibleRowHeight {
			get { return mDisplayRows.TotalHeight; }
		}
		

		/// <summary>
		/// Returns the sorted columns of the collection collection.
		/// </summary>
		public GridColumn[] SortedColumns {
			get { return mCurrentSort; }

		}


		/// <summary>
		/// Returns the collection of grouped columns in the collection.
		/// </summary>
		public GridColumn[] GroupedColumns {
			get { return mGrouping.Columns; }
		}


		/// <summary>
		/// Returns the current group in effect for the collection.
		/// </summary>
		public Grouping Grouping {
			get { return mGrouping; }
		}


		/// <summary>
		/// Gets/sets the current filter for the collection.
		/// </summary>
		public IRowFilter RowFilter {
			get { return mRowFilter; }
			set { 
				mRowFilter = value;
				// Swapping the filter changes which rows are visible, so the display set is
				// rebuilt unless a BeginSort block will do that later.
				if (mBeginSortCounter == 0) ReSort();
			}
		}

		#endregion Public Properties

		/// <summary>
		/// Synchronous pruning. For example, 105 rows with RowLimit 100 removes 5 rows. A zero or
		/// negative difference removes none.
		/// </summary>
		private void CheckRowLimits() {
			if (mGrid.LimitRows && mGridRows.RowCount > 0) {
				
				int diff = mGridRows.RowCount - mGrid.RowLimit;
				for (int i = 0; i < diff; i++) {
					IDataRow row = null;
					switch (mGrid.PruneMethod) {
						case PruneMethod.FirstAdded:
							// The sorted variants take rows from the display set, so they can only
							// prune rows that are currently visible.
							row = mGridRows.GetFirstRow();
							break;
						case PruneMethod.LastAdded:
							row = mGridRows.GetLastRow();
							break;
						case PruneMethod.FirstSorted:
							row = mDisplayRows.GetFirstRow();
							break;
						case PruneMethod.LastSorted:
							row = mDisplayRows.GetLastRow();
							break;
					}
					// RemoveRow(row, false) removes the row from the index and the collections and
					// raises the row-count event for each pruned row.
					if (null != row) RemoveRow(row, false);
				}
			}
		}

		/// <summary>
		/// Called from inside FlushBuffer. It applies removals directly instead of queueing them,
		/// so the limit holds before pending rows are shown.
		/// </summary>
		private void CheckRowLimitsAsync() {
			if (mGrid.LimitRows && mGridRows.RowCount > 0) {

				int diff = mGridRows.RowCount - mGrid.RowLimit;
				for (int i = 0; i < diff; i++) {
					IDataRow row = null;
					switch (mGrid.PruneMethod) {
						case PruneMethod.FirstAdded:
							row = mGridRows.GetFirstRow();
							break;
						case PruneMethod.LastAdded:
							row = mGridRows.GetLastRow();
							break;
						case PruneMethod.FirstSorted:
							row = mDisplayRows.GetFirstRow();
							break;
						case PruneMethod.LastSorted:
							row = mDisplayRows.GetLastRow();
							break;
					}
					if (null != row) { 
						// The index key has to be computed the same way AddRow stored it, either
						// the key column value or the RowId.
						object findvalue = mFindIndex >= 0 ? row[mFindIndex] : row.RowId;
						lock (mIndexedRows.SyncRoot) {
							mIndexedRows.Remove(findvalue);
						}

						// Removing the row here also drops it from mPendingRows, so a pruned row
						// is not re-added to the display afterwards.
						BufferedRemoveRow(row);
					}
				}
			}
		}


		//========================================================================
		// Public Methods
		//========================================================================

		/// <summary>
		/// Removes all the row from the collection and the points to be displayed.
		/// </summary>
		public void BufferedClearRows() {
			// Display and grouping are emptied before the master set, and focus and selection are
			// cleared because they may point at rows that no longer exist.
			mDisplayRows.ClearRows();
			mGrouping.ClearRows();
			mGridRows.ClearRows();

			mGrid.ClearFocus();
			mGrid.ClearSelection();
		}


		/// <summary>
		/// Adds the specified row to the collection and the points to be displayed.
		/// </summary>
		/// <param name="row">Reference to the row to add.</param>
		public void BufferedAddRow(IDataRow row) {
			
			// Metrics are counted per call. FlushBuffer resets them at the start of each flush, so
			// the values describe one flush.
			if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedAdds.Increment();
			
			// Add a row to the collection
			mGridRows.AddRow(row);
			// Group membership has to be recorded before AddDisplayRow, because the display tree's
			// ordering and group state are read from the grouping.
			if (!Grouping.IsEmpty) Grouping.AddRow(row);

			// Add row the the collection of displayed rows.
			AddDisplayRow(row);
			

			mGrid.DoAddRow(row);

			// In asynchronous mode the limit is enforced once per flush by CheckRowLimitsAsync
			// instead of after every single add.
			if (mGrid.AsyncMode == AsyncMode.Syncronous) CheckRowLimits();
		} // BufferedAddRow()


		/// <summary>
		/// Updates an existing row with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="rowdata">Collection of objects containing the new data.</param>
		public void BufferedUpdateRow(IDataRow row, object[] rowdata) {
			// Defaults to batch mode: the row is parked in mPendingRows and shown again only when
			// the flush completes.
			BufferedUpdateRow(row,rowdata,true);
		}


		/// <summary>
		/// Updates an existing row with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="rowdata">Collection of objects containing the new data.</param>
		/// <param name="batchmode">Boolean indicating if the row should be added to the batch tracking or immediately updated in the collection.</param>
		public void BufferedUpdateRow(IDataRow row, object[] rowdata, bool batchmode) {

			if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedUpdates.Increment();
			
			// The row must leave the display tree before its data changes. The tree is ordered by
			// row data, and changing the key of a row still in the tree would leave it misplaced
			// and unfindable.
			if (row.IsVisible) {
				mDisplayRows.RemoveRow(row);
				row.IsVisible = false;
			}

			// In sorted merge grouping every row of a top-level group shares the group column
			// values. Updating one row's group columns therefore rewrites the same columns in all
			// its siblings.
			if (!mGrouping.IsEmpty && mGrouping.GroupMode == GroupMode.SortedMergeGrouping) {
				
				// Need to update all the other rows withing the grouping
				GroupId gid = mGrouping.GetGroupLevelId(row, 0);

				// Siblings are taken from the level-0 group as it stands before the new data is
				// applied, so the group is found by the old values.
				IDataRow[] rows = mGrouping.GetGroupRows( gid );

				foreach (IDataRow gr in rows) {
					
					// Remove the current updated row from the display collection
					if (gr.IsVisible) {
						mDisplayRows.RemoveRow(gr);
						gr.IsVisible = false;
					}
					// The updated row itself is skipped here. It gets its full new data below,
					// after its siblings.
					if (gr != row) {
						// Update the row data to the new values
						for (int i = 0; i < mGrouping.Columns.Length; i++) {
							int dataindex = mGrouping.Columns[i].DataIndex;
							// Only group columns are copied to siblings. Their other columns keep
							// their own values.
							gr.RowData[dataindex] = rowdata[dataindex];
						}

						if (batchmode) {
							// Keyed by RowId, so a sibling touched by several updates in one flush
							// is re-added only once.
							mPendingRows[gr.RowId] = gr;
						} else AddDisplayRow(gr);
					}
				}

				// Reset the row data
				row.RowData = new DataRow.ArrayData(rowdata);

			} else {
				// The new array replaces the row's data object as a whole.
				row.RowData = new DataRow.ArrayData(rowdata);
			}

			// Outside batch mode the row is filtered and re-added at once, and the grid is told
			// about each update individually.
			if (batchmode) {
				mPendingRows[row.RowId] = row;
			} else {
				AddDisplayRow(row);
				mGrid.DoUpdateRow(row);
			}
		}


		/// <summary>
		/// Updates an existing row with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="dataobject">IGridDataObject containing the new data.</param>
		public void BufferedUpdateRow(IDataRow row, IGridDataObject dataobject) {
			BufferedUpdateRow(row,dataobject,true);
		}


		/// <summary>
		/// Updates an existing row with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="dataobject">IGridDataObject containing the new data.</param>
		/// <param name="batchmode">Boolean indicating if the row should be added to the batch tracking or immediately updated in the collection.</param>
		public void BufferedUpdateRow(IDataRow row, IGridDataObject dataobject, bool batchmode) {

			if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedUpdates.Increment();
			
			if (row.IsVisible) {
				mDisplayRows.RemoveRow(row);
				row.IsVisible = false;
			}

			// Same sibling propagation as the object[] overload, with values read through the data
			// object's indexer.
			if (!mGrouping.IsEmpty && mGrouping.GroupMode == GroupMode.SortedMergeGrouping) {
				
				// Need to update all the other rows withing the grouping
				GroupId gid = mGrouping.GetGroupLevelId(row, 0);

				IDataRow[] rows = mGrouping.GetGroupRows( gid );

				foreach (IDataRow gr in rows) {
					
					// Remove the current updated row from the display collection
					if (gr.IsVisible) {
						mDisplayRows.RemoveRow(gr);
						gr.IsVisible = false;
					}
					if (gr != row) {
						// Update the row data to the new values
						for (int i = 0; i < mGrouping.Columns.Length; i++) {
							int dataindex = mGrouping.Columns[i].DataIndex;
							gr.RowData[dataindex] = dataobject[dataindex];
						}

						if (batchmode) {
							mPendingRows[gr.RowId] = gr;
						} else AddDisplayRow(gr);
					}
				}

				// Reset the row data
				row.RowData = dataobject;

			} else {
				row.RowData = dataobject;
			}


			if (batchmode) {
				mPendingRows[row.RowId] = row;
			} else {
				AddDisplayRow(row);
				mGrid.DoUpdateRow(row);
			}
		}


		/// <summary>
		/// Updates an existing row with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="rowdata">Collection of objects containing the new data.</param>
		public void BufferedUpdateRow(IDataRow row, int[] dataindicies, object[] rowdata) {
			BufferedUpdateRow(row, dataindicies, rowdata, true);
		}


		/// <summary>
		/// Updates an existing row with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="rowdata">Collection of objects containing the new data.</param>
		/// <param name="batchmode">Boolean indicating if the row should be added to the batch tracking or immediately updated in the collection.</param>
		public void BufferedUpdateRow(IDataRow row, int[] dataindicies, object[] rowdata, bool batchmode) {

			if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedUpdates.Increment();
			
			if (row.IsVisible) {
				mDisplayRows.RemoveRow(row);
				row.IsVisible = false;
			}

			// For partial updates, siblings are rewritten only when at least one changed index is
			// a group column.
			if (!mGrouping.IsEmpty && mGrouping.GroupMode == GroupMode.SortedMergeGrouping) {
				
				// Used as a set of the data indices of the group columns.
				Dictionary<int, int> grpdataindicies = new Dictionary<int, int>();
				foreach (GridColumn gc in mGrouping.Columns) {
					grpdataindicies[gc.DataIndex] = gc.DataIndex;
				}

				bool foundgrp = false;

				for (int i = 0; i < dataindicies.Length; i++) {
					if (grpdataindicies.ContainsKey(dataindicies[i])) {
						foundgrp = true;
						break;
					}
				}

				if (foundgrp) {
					// Need to update all the other rows withing the grouping
					GroupId gid = mGrouping.GetGroupLevelId(row, 0);

					IDataRow[] rows = mGrouping.GetGroupRows( gid );

					foreach (IDataRow gr in rows) {
					
						// Remove the current updated row from the display collection
						if (gr.IsVisible) {
							mDisplayRows.RemoveRow(gr);
							gr.IsVisible = false;
						}
						if (gr != row) {
							// Update the row data to the new values
							for (int i = 0; i < dataindicies.Length; i++) {
								// rowdata is positional with dataindicies. For example,
								// dataindicies {3,5} with rowdata {a,b} sets column 3 to a and
								// column 5 to b, and only the grouped ones are copied to siblings.
								if (grpdataindicies.ContainsKey(dataindicies[i])) gr.RowData[dataindicies[i]] = rowdata[i];
							}

							if (batchmode) {
								mPendingRows[gr.RowId] = gr;
							} else AddDisplayRow(gr);
						}
					}
				}
			}


			// Apply the updates to the row
			for (int i = 0; i < dataindicies.Length; i++) {
				// Applies the changes in place on the existing data object, unlike the full-row
				// overloads, which replace it.
				row.RowData[dataindicies[i]] = rowdata[i];
			}
			
			
			if (batchmode) {
				mPendingRows[row.RowId] = row;
			} else {
				AddDisplayRow(row);
				mGrid.DoUpdateRow(row);
			}
		}
		
		
		/// <summary>
		/// Updates all the rows within a group hierarch with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="rowdata">Collection of objects containing the new data.</param>
		/// <param name="grouplevel">Group level hierarchy to update.</param>
		public void BufferedUpdateGroupRows(IDataRow row, int[] dataindicies, object[] rowdata, int grouplevel ) {
			BufferedUpdateGroupRows(row,dataindicies,rowdata,grouplevel, true);
		}


		/// <summary>
		/// Updates all the rows within a group hierarch with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="rowdata">Collection of objects containing the new data.</param>
		/// <param name="grouplevel">Group level hierarchy to update.</param>
		/// <param name="batchmode">Boolean indicating if the row should be added to the batch tracking or immediately updated in the collection.</param>
		public void BufferedUpdateGroupRows(IDataRow row, int[] dataindicies, object[] rowdata, int grouplevel, bool batchmode ) {

			if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedGroupUpdates.Increment();
			
			// Get the IDataRow collection of rows within the group level hierarchy.
			IDataRow[] rows = GetGroupRows(row,grouplevel);
			
			foreach (IDataRow r in rows) {
				
				// Remove row from the display collection
				if (r.IsVisible) {
					mDisplayRows.RemoveRow(r);
					r.IsVisible = false;
				}

				// Update the datata
				for (int i = 0; i < dataindicies.Length ; i++ ) {
					// The same columns and values are written to every row of the group.
					r.RowData[dataindicies[i]] = rowdata[i];
				}
				
				if (batchmode) {
					mPendingRows[r.RowId] = r;
				} else AddDisplayRow(r);
			}
		}
		
		
		/// <summary>
		/// Updates all the rows within a group hierarch with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="dataobject">IGridDataObject containing the new data.</param>
		public void BufferedUpdateGroupRows(IDataRow row, IGridDataObject dataobject) {
			BufferedUpdateGroupRows(row,dataobject,true);
		}
		
		
		/// <summary>
		/// Updates all the rows within a group hierarch with new data.
		/// </summary>
		/// <param name="row">Reference to row to update.</param>
		/// <param name="dataobject">IGridDataObject containing the new data.</param>
		/// <param name="batchmode">Boolean indicating if the row should be added to the batch tracking or immediately updated in the collection.</param>
		public void BufferedUpdateGroupRows(IDataRow row, IGridDataObject dataobject, bool batchmode) {

			if (mGrid.Metrics.Tracking) {
				mGrid.Metrics.BufferedGroupUpdates.Increment();
				// BufferedUpdates is counted once for each member row, bracketed by
				// Begin/EndUpdate.
				mGrid.Metrics.BufferedUpdates.BeginUpdate();
			}

			// Get the IDataRow collection of rows within the group level hierarchy.
			IDataRow[] rows = GetGroupRows(row,0);

			foreach (IDataRow r in rows) {

				if (mGrid.Metrics.Tracking) {
					mGrid.Metrics.BufferedUpdates.Increment();
				}

				// Remove row from the display collection
				if (r.IsVisible) {
					mDisplayRows.RemoveRow(r);
					r.IsVisible = false;
				}

				// Update the datata
				dataobject.UpdateData(r.RowData);

				if (batchmode) {
					mPendingRows[r.RowId] = r;
				} else AddDisplayRow(r);
			}
			
			if (mGrid.Metrics.Tracking) {
				mGrid.Metrics.BufferedUpdates.EndUpdate();
			}
		}


		/// <summary>
		/// Removes the specified row from the collection and the points to be is displayed.
		/// </summary>
		/// <param name="row">Reference to the row to remove.</param>
		public void BufferedRemoveRow(IDataRow row) {

			if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedRemoves.Increment();
			
			// Remove the row from the collection
			if (!Grouping.IsEmpty) Grouping.RemoveRow(row);

			// Remove row from the collection of sorted rows.
			mDisplayRows.RemoveRow(row);
			row.IsVisible = false;

			// Remove row from the collection
			mGridRows.RemoveRow(row);

			// A removed row must not be re-added when the pending rows are applied at the end of
			// the flush.
			mPendingRows.Remove(row.RowId);

			mGrid.DoRemoveRow(row);
		}


		/// <summary>
		/// Loops through all the data updates in the buffer proccessing them.
		/// </summary>
		public void FlushBuffer() {

			// While a batch is open, queued items stay in the queue and are applied by the first
			// flush after EndBatchUpdate.
			if (mBatching) {
				Tracing.InfoTrace("DataManager.FlushBuffer(), Skipping flush while batch in progress.");
				return;
			}

			// Pending rows belong to a single flush.
			mPendingRows.Clear();

			//Dequeue all the updates from the data queue
			ArrayList updates = this.mDataQueue.DequeueAll();

			if (mGrid.Metrics.Tracking) {
				
				mGrid.Metrics.TotalUpdates.SetValue(updates.Count);

				mGrid.Metrics.BufferedUpdates.BeginUpdate();
				mGrid.Metrics.BufferedUpdates.SetValue(0);
				mGrid.Metrics.BufferedUpdateVoids.BeginUpdate();
				mGrid.Metrics.BufferedUpdateVoids.SetValue(0);
				mGrid.Metrics.BufferedGroupUpdates.BeginUpdate();
				mGrid.Metrics.BufferedGroupUpdates.SetValue(0);
				mGrid.Metrics.BufferedGroupUpdateVoids.BeginUpdate();
				mGrid.Metrics.BufferedGroupUpdateVoids.SetValue(0);
				mGrid.Metrics.BufferedAdds.BeginUpdate();
				mGrid.Metrics.BufferedAdds.SetValue(0);
				mGrid.Metrics.BufferedRemoves.BeginUpdate();
				mGrid.Metrics.BufferedRemoves.SetValue(0);

			}

			// Void any duplicate row updates
			Dictionary<uint, IBufferItem> updatevoids = new Dictionary<uint, IBufferItem>();
			Dictionary<uint, IBufferItem> groupupdatevoids = new Dictionary<uint, IBufferItem>();
			for (int i = 0; i < updates.Count; i++) {
				IBufferItem bi = updates[i] as IBufferItem;
				if (bi is UpdateBufferItem) {
					IBufferItem item;
					if (updatevoids.TryGetValue(bi.RowId, out item)) {
						// A partial update sets only its own columns, so the earlier update still
						// runs.
						if (!((UpdateBufferItem)bi).Partial) {
							item.VoidItem();
							if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedUpdateVoids.Increment();
						}
						// The newest item takes the key, so a later full update voids this one in
						// turn.
						updatevoids[bi.RowId] = bi;
					} else {
						updatevoids[bi.RowId] = bi;
					}
				} else if (bi is UpdateGroupBufferItem) {
					IBufferItem item;
					if (groupupdatevoids.TryGetValue(bi.RowId, out item)) {
						item.VoidItem();
						if (mGrid.Metrics.Tracking) mGrid.Metrics.BufferedGroupUpdateVoids.Increment();
						groupupdatevoids[bi.RowId] = bi;
					} else {
						groupupdatevoids[bi.RowId] = bi;
					}
				}
			}

			// Process all teh updates
			if (null != updates && updates.Count > 0) {
				// Begin/EndUpdate bracket the whole pass so the grid repaints once. The finally
				// clause ends the update even if an item throws.
				mGrid.BeginUpdate();
				try {
					for (int i = 0; i < updates.Count; i++) {
						IBufferItem bi = updates[i] as IBufferItem;
						// Items run in queue order, so an add, a removal and a clear keep their
						// relative order.
						if (!bi.Voided) bi.Execute(this);
					}

					// Pruning runs after all items and before pending rows are shown, so rows
					// pruned here are never displayed.
					CheckRowLimitsAsync();
					
					// Each touched row is announced once. A row already re-shown through another
					// path is not added to the display a second time.
					foreach (IDataRow row in mPendingRows.Values) {
						if (!row.IsVisible) AddDisplayRow(row);
						mGrid.DoUpdateRow(row);
					}

					mPendingRows.Clear();

				} catch (Exception ex) {
					Tracing.ErrorTrace("DataManager.FlushBuffer(), Error: {0}", ex.ToString());
				} finally {
					mGrid.EndUpdate(true);
				}

				// Count and flush events are raised only when something was dequeued.
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
				if (mGrid.Metrics.Tracking) {
					mGrid.OnDataFlushComplete(new DataFlushCompleteEventArgs( mGrid.Metrics.BufferedUpdates.Value, mGrid.Metrics.BufferedAdds.Value, mGrid.Metrics.BufferedRemoves.Value ));
				} else {
					mGrid.OnDataFlushComplete(new DataFlushCompleteEventArgs( 0, 0, 0 ));
				}
			}
			// Closes the metric brackets opened at the top, whether or not anything was processed.
			if (mGrid.Metrics.Tracking) 		{
				mGrid.Metrics.BufferedUpdates.EndUpdate();
				mGrid.Metrics.BufferedUpdateVoids.EndUpdate();
				mGrid.Metrics.BufferedGroupUpdates.EndUpdate();
				mGrid.Metrics.BufferedGroupUpdateVoids.EndUpdate();
				mGrid.Metrics.BufferedAdds.EndUpdate();
				mGrid.Metrics.BufferedRemoves.EndUpdate();
			}

		} // FlushBuffer()


		/// <summary>
		/// Void doing any updates while a batch update is being proccessed.
		/// </summary>
		public void BeginBatchUpdate() {
			// Shares the index lock so that opening or closing a batch is ordered against
			// producers adding or removing rows.
			lock (mIndexedRows.SyncRoot) {
				if (!mBatching) {
					mBatching = true;
				} else
					Tracing.ErrorTrace("DataManager.BeginBatchUpdate(), Batch already started.");
			}
		}


		/// <summary>
		/// Start processing updates again.
		/// </summary>
		public void EndBatchUpdate() {
			lock (mIndexedRows.SyncRoot) {
				if (mBatching) {
					mBatching = false;
				} else
					Tracing.ErrorTrace("DataManager.EndBatchUpdate(), Batch not started.");
			}
		}


		/// <summary>
		/// Removes all the rows from the collection.
		/// </summary>
		public void ClearRows(bool async) {

			// Queued items are discarded and a clear is queued in their place, so anything
			// enqueued after this call is applied after the clear.
			if (async) {

				lock (mIndexedRows.SyncRoot) {

					// The index is emptied at once, so new adds are not mistaken for updates of
					// rows that are about to be cleared.
					mIndexedRows.Clear();

					this.mDataQueue.DequeueAll();
					IBufferItem item = new ClearBufferItem();
					this.mDataQueue.Enqueue(item);
				}

			} else {
				this.mDataQueue.Clear();
				this.mIndexedRows.Clear();
				BufferedClearRows();
			}
		}

		/// <summary>
		/// Adds a new row to the collection.
		/// </summary>
		/// <param name="rowdata">Collection of objects that are the row data.</param>
		/// <param name="height">Height of the row being added.</param>
		/// <returns>Reference to the added row.</returns>
		public IDataRow AddRow(object[] rowdata, int height, bool async) {
			bool added = false;
			// Discards the added flag. Callers that need to know whether a row was created use the
			// ref overload.
			return AddRow(rowdata, height, async, ref added);
		}

		/// <summary>
		/// Adds a new row to the collection.
		/// </summary>
		/// <param name="rowdata">Collection of objects that are the row data.</param>
		/// <param name="height">Height of the row being added.</param>
		/// <returns>Reference to the added row.</returns>
		public IDataRow AddRow(object[] rowdata, int height, bool async, ref bool added) {

			IDataRow row;
			// Lock is only made on the add to the row collection.
			lock (mIndexedRows.SyncRoot) {


				if (this.mFindIndex >= 0) {
					row = this.mIndexedRows[rowdata[mFindIndex]] as IDataRow;

					if (null != row) {
						// Update the existing row
						if (async) {
							IBufferItem buffitem = new UpdateBufferItem(row, rowdata);
							this.mDataQueue.Enqueue(buffitem);
						} else {
							BufferedUpdateRow(row, rowdata, false);
							mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
						}
						added = false;
						return row;
					}
				}

				// Compute row height
				int rowheight = mGrid.DefaultRowHeight;
				if (height > -1) {
					rowheight = height;
				}

				// Make a new row and assign row data.
				row = new DataRow(mLastRowId++, rowdata, rowheight );

				added = true;

				object findvalue = mFindIndex >= 0 ? rowdata[mFindIndex] : row.RowId;
				this.mIndexedRows[findvalue] = row;
			}

			// Measuring text needs a Graphics from the control and runs outside the lock.
			if (this.mGrid.AutoSizeRowHeights && height < 0) {
				using (GraphicsCache cache = new GraphicsCache()) {
					System.Drawing.Graphics g = this.mGrid.CreateGraphics();
					cache.Add(g);
					row.Height = this.mGrid.ComputeRowBestFitHeight(row, g, cache);
				}
			}

			// Checked after the increment, so the last usable RowId is UInt32.MaxValue - 1.
			if (mLastRowId == UInt32.MaxValue)
				throw new ApplicationException("DataManager.AddRow(), RowId overflow.");


			if (async) {

				IBufferItem buffitem = new AddBufferItem(row);
				this.mDataQueue.Enqueue(buffitem);

			} else {

				// Add the row the the collection
				this.BufferedAddRow(row);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}

			return row;
		}


		/// <summary>
		/// Adds a new row to the collection.
		/// </summary>
		/// <param name="dataobject">Class implementing IGridDataObject that is used as row data.</param>
		/// <param name="height">Height of the row being added.</param>
		/// <returns>Reference to the added row.</returns>
		public IDataRow AddRow(IGridDataObject dataobject, int height, bool async) {
			bool added = false;
			return AddRow(dataobject, height, async, ref added);
		}


		/// <summary>
		/// Adds a new row to the collection.
		/// </summary>
		/// <param name="dataobject">Class implementing IGridDataObject that is used as row data.</param>
		/// <param name="height">Height of the row being added.</param>
		/// <returns>Reference to the added row.</returns>
		public IDataRow AddRow(IGridDataObject dataobject, int height, bool async, ref bool added) {

			IDataRow row;
			// This overload looks up, assigns the RowId and inserts the find value under the lock.
			lock (this.mIndexedRows.SyncRoot) {
			if (this.mFindIndex >= 0) {
				row = this.mIndexedRows[dataobject[mFindIndex]] as IDataRow;

				if (null != row) {
					// Update the existing row
					if (async) {
						IBufferItem buffitem = new UpdateBufferItem(row, dataobject);
						this.mDataQueue.Enqueue(buffitem);
					} else {
						BufferedUpdateRow(row, dataobject);
						mGrid.OnRowCountChanged(mIndexedRows.Count, mDisplayRows.RowCount);
					}
					added = false;
					return row;
				}
			}

			// Compute row height
			int rowheight = mGrid.DefaultRowHeight;
			if (height > -1) {
				rowheight = height;
			}

			// Make a new row and assign row data.
			row = new DataRow(mLastRowId++, dataobject, rowheight );

			added = true;

			object findvalue = mFindIndex >= 0 ? dataobject[mFindIndex] : row.RowId;
			// The key is read from the data object when indexing is on, otherwise the new RowId is
			// the key.
				this.mIndexedRows[findvalue] = row;
			}

			if (this.mGrid.AutoSizeRowHeights && height < 0) {
				using (GraphicsCache cache = new GraphicsCache()) {
					System.Drawing.Graphics g = this.mGrid.CreateGraphics();
					cache.Add(g);
					row.Height = this.mGrid.ComputeRowBestFitHeight(row, g, cache);
				}
			}

			if (mLastRowId == UInt32.MaxValue)
				throw new ApplicationException("DataManager.AddRow(), RowId overflow.");

			if (async) {
				IBufferItem buffitem = new AddBufferItem(row);
				this.mDataQueue.Enqueue(buffitem);
			} else {

				// Add the row the the collection
				this.BufferedAddRow(row);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}

			return row;
		}


		/// <summary>
		/// Removes a row from the collection and updates state.
		/// </summary>
		/// <param name="row">Reference to the row to remove.</param>
		public void RemoveRow(IDataRow row, bool async) {

			// The key is read from the row's current data, so it has to match the value that was
			// indexed.
			object removevalue = mFindIndex >= 0 ? row[mFindIndex] : row.RowId;

			lock (mIndexedRows.SyncRoot) {
				// The row leaves the index at once, even in async mode, so a re-add with the same
				// key creates a new row.
				mIndexedRows.Remove(removevalue);
			}

			if (async) {
				IBufferItem buffitem = new RemoveBufferItem(row);
				this.mDataQueue.Enqueue(buffitem);
			} else {
				BufferedRemoveRow(row);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}
		}

		/// <summary>
		/// Removes a row from the collection and updates state.
		/// </summary>
		/// <param name="rowdata">Reference to the object[] data rows to remove.</param>
		public void RemoveRow(object[] rowdata, bool async) {

			IDataRow removerow;
			if (mFindIndex >= 0) {
				lock (mIndexedRows.SyncRoot) {
					removerow = mIndexedRows[rowdata[mFindIndex]] as IDataRow;
					if (removerow == null) {
						Tracing.ErrorTrace("DataManager.RemoveRow(), Row not found in row index. Index Value: {0}", rowdata[mFindIndex]);
						return;
					}
					else
						this.mIndexedRows.Remove(rowdata[mFindIndex]);
				}
			} else
				throw new ApplicationException("DataManager.RemoveRow(), Index not set, must remove row using the overload that takes the row to remove.");

			if (async) {
				IBufferItem buffitem = new RemoveBufferItem(removerow);
				this.mDataQueue.Enqueue(buffitem);
			} else {
				BufferedRemoveRow(removerow);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}

		}


		/// <summary>
		/// Removes a row from the collection and updates state.
		/// </summary>
		/// <param name="dataobject">Implementation of IGridDataObject that is a match for the row intented for removal.</param>
		public void RemoveRow(IGridDataObject dataobject, bool async) {

			IDataRow removerow;
			if (mFindIndex >= 0) {
				removerow = mIndexedRows[dataobject[mFindIndex]] as IDataRow;
				if (removerow == null) {
					Tracing.ErrorTrace("DataManager.RemoveRow(), Row not found in row index. Index Value: {0}", dataobject[mFindIndex]);
					return;
				} else {
					lock (mIndexedRows.SyncRoot) {
						this.mIndexedRows.Remove(dataobject[mFindIndex]);
					}
				}
			} else
				throw new ApplicationException("DataManager.RemoveRow(), Index not set, must remove row using the overload that takes the row to remove.");

			if (async) {
				IBufferItem buffitem = new RemoveBufferItem(removerow);
				this.mDataQueue.Enqueue(buffitem);
			} else {
				BufferedRemoveRow(removerow);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}
		}


		/// <summary>
		/// Updates an existing rows data.
		/// </summary>
		/// <param name="row">Reference to the row to update.</param>
		/// <param name="rowdata">Collection of objects that are the row data.</param>
		public void UpdateRow(IDataRow row, object[] rowdata, bool async) {
			if (async) {

				IBufferItem buffitem = new UpdateBufferItem(row, rowdata);
				this.mDataQueue.Enqueue(buffitem);

			} else {
				BufferedUpdateRow(row, rowdata, false);
				mGrid.OnRowCountChanged(mIndexedRows.Count, mDisplayRows.RowCount);
			}
		}


		/// <summary>
		/// Updates an existing rows data.
		/// </summary>
		/// <param name="row">Reference to the row to update.</param>
		/// <param name="dataobject">Reference to the IGridDataObject instance containing the data.</param>
		public void UpdateRow(IDataRow row, IGridDataObject dataobject, bool async) {

			if (async) {

				IBufferItem buffitem = new UpdateBufferItem(row, dataobject);
				this.mDataQueue.Enqueue(buffitem);

			} else {
				BufferedUpdateRow(row, dataobject, false);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}
		}


		/// <summary>
		/// Updates an existing rows data.
		/// </summary>
		/// <param name="row">Reference to the row to update.</param>
		/// <param name="rowdata">Collection of objects that are the row data.</param>
		public void UpdateRow(IDataRow row, int[] dataindicies, object[] rowdata, bool async) {

			if (async) {

				IBufferItem buffitem = new UpdateBufferItem(row, dataindicies, rowdata );
				this.mDataQueue.Enqueue(buffitem);

			} else {
				BufferedUpdateRow(row, dataindicies, rowdata, false);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}
		}
		
		
		/// <summary>
		/// Method called iwhen a row is updated that is part of a MergeGroup.  Results in all other
		/// row in the merge group being updated with the matching data on the sequenced columns.
		/// </summary>
		/// <param name="row">Row being updated.</param>
		/// <param name="dataobject">Data to update group rows with.</param>
		public void UpdateGroupRows(IDataRow row, IGridDataObject dataobject, bool async) {

			if (async) {

				IBufferItem buffitem = new UpdateGroupBufferItem(row, dataobject );
				this.mDataQueue.Enqueue(buffitem);

			} else {
				BufferedUpdateGroupRows(row, dataobject, false);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}
		}
		
		
		/// <summary>
		/// Method called iwhen a row is updated that is part of a MergeGroup.  Results in all other
		/// row in the merge group being updated with the matching data on the sequenced columns.
		/// </summary>
		/// <param name="row">Row being updated.</param>
		/// <param name="dataindicies">Data columns to update on the rows within the group</param>
		/// <param name="rowdata">Data to update group rows with.</param>
		public void UpdateGroupRows(IDataRow row, int[] dataindicies, object[] rowdata, int grouplevel, bool async) {

			if (async) {

				IBufferItem buffitem = new UpdateGroupBufferItem(row, dataindicies, rowdata, grouplevel );
				this.mDataQueue.Enqueue(buffitem);

			} else {
				BufferedUpdateGroupRows(row, dataindicies, rowdata, grouplevel, false);
				mGrid.OnRowCountChanged(mGridRows.RowCount, mDisplayRows.RowCount);
			}
		}


		/// <summary>
		/// Used to toggle the expanded/collapsed state of the specified group row and column.
		/// The group is expanded if it is currently collapsed and visa versa.
		/// </summary>
		/// <param name="row">Reference to the row to check for the group.</param>
		/// <param name="level">Group level to check.</param>
		public void ToggleCollapseGroup(IDataRow row, int level) {

			// Collections with their own group support handle the toggle. The TreeSet path reads
			// the current state from the grouping and flips it.
			if (mDisplayRows is IGroupedCollection) {
				((IGroupedCollection) mDisplayRows).CollapseGroup(row, level);
			} else if (mDisplayRows is TreeSet) {
				TreeSet treeset = mDisplayRows as TreeSet;
				GroupId groupid = mGrouping.GetGroupLevelId(row, level);
				if (mGrouping.IsCollapsed(groupid)) {
					treeset.ExpandGroup(row, level);
				} else {
					treeset.CollapseGroup(row, level);
				}
			}
		}

		/// <summary>
		/// Forces the specified group row and column to be in the collapsed state.
		/// If the current state is already collapsed this is a no op.
		/// </summary>
		/// <param name="row">Reference to the row to check for the group starting.</param>
		/// <param name="level">Group level to collapse.</param>
		public void XXXCollapseGroup(IDataRow row, int level) {
			
			if (mDisplayRows is IGroupedCollection) {
				((IGroupedCollection) mDisplayRows).CollapseGroup(row, level);
			} else {
				TreeSet treeset = mDisplayRows as TreeSet;
				GroupId groupid = mGrouping.GetGroupLevelId(row, level);
				if (!mGrouping.IsCollapsed(groupid)) {
					treeset.CollapseGroup(row, level);
				}
			}
		}
		
		
		/// <summary>
		/// Forces the specified group row and column to be in the expanded state.
		/// If the current state is already expanded this is a no op.
		/// </summary>
		/// <param name="row">Reference to the row to check for the group starting.</param>
		/// <param name="level">Group level to expand.</param>
		public void XXXExpandGroup(IDataRow row, int level) {
			
			if (mDisplayRows is IGroupedCollection) {
				((IGroupedCollection) mDisplayRows).ExpandGroup(row, level);
			} else {
				TreeSet treeset = mDisplayRows as TreeSet;
				GroupId groupid = mGrouping.GetGroupLevelId(row, level);
				if (mGrouping.IsCollapsed(groupid)) {
					treeset.ExpandGroup(row, level);
				}
			}
		}
		

		/// <summary>
		/// Sets the height of the specified display row and updates the display pions
		/// controls to reflect the modification to the row height.
		/// </summary>
		/// <param name="row">Reference to the row to modify.</param>
		/// <param name="newheight">Height to modify the row to.</param>
		public void SetRowHeight(IDataRow row, int newheight) {
			// Remove the row from the tree, set the new height
			// and reinsert the row.

			if (!mDisplayRows.ContainsRow(row) ) {
				row.Height = newheight;
				return;
			}

			// The display tree keeps running height sums, so the row is taken out and reinserted
			// to keep offsets consistent.
			mDisplayRows.RemoveRow(row);
			row.Height = newheight;
			mDisplayRows.AddRow(row);
		}

		public void SetAllRowsToDefaultHeight() {
			// Queued rows are applied first so they are included in the reset.
			if (mGrid.AsyncMode == AsyncMode.Asynchronous)
				FlushBuffer();

			int defaultheight = this.mGrid.DefaultRowHeight;

			lock (mIndexedRows.SyncRoot) {
				foreach (IDataRow row in this.mIndexedRows.Values) {
					row.Height = defaultheight;
				}
			}

			// Rebuilding the grouping inside BeginSort/EndSort avoids an intermediate resort.
			// ReSort is then called outright, because EndSort only resorts when the counter
			// reaches zero.
			BeginSort();
			SetGroupColumns(this.mGrouping.Columns);
			EndSort();
			ReSort();
		}

		/// <summary>
		/// Increments the begin sort counter.  While the counter is >0 any resort request
		/// are ignored.  This exists so that mulitple sort/group columns can be set without
		/// an intermediate resort.  Typically used when settling multiple sort columns.
		/// </summary>
		public void BeginSort() {
			this.mBeginSortCounter++;
		}


		/// <summary>
		/// Decremeent the begin sort counter.  If the counter reaches 0 a resort is requested.
		/// </summary>
		public void EndSort() {
			// Calls must pair with BeginSort. Only the outermost EndSort triggers the resort.
			this.mBeginSortCounter--;
			if (this.mBeginSortCounter == 0)
				ReSort();
		}


		/// <summary>
		/// Resorts and filters the row collection.
		/// </summary>
		public void ReSort() {
			ReSort(true);
		}


		/// <summary>
		/// Resorts and filters the row collection.
		/// </summary>
		public void ReSort(bool refilter) {

			// The group bookkeeping is cleared because every row is added to the grouping again
			// below.
			mGrouping.Reset();

			//----------------------------------------------------------
			// Collect selecte and focused rows
			//----------------------------------------------------------
			GridRow[] selected = mGrid.SelectedRows();
			GridRow focusedrow = mGrid.FocusedRow;

			//----------------------------------------------------------
			// Build the current sort order and select into mCurrentSort
			//----------------------------------------------------------

			List<RowSort> colorder = new List<RowSort>();

			// Group columns lead the ordering so that rows of a group stay together. If the first
			// group column has no direction, it is added ascending: first in row grouping, so its
			// groups stay together, and last in merge grouping.
			if (mGrouping.Columns.Length > 0) {

				GridColumn firstgroup = mGrouping.Columns[0];

				foreach (GridColumn gc in  mGrouping.Columns) {
					if (gc.SortDirection != SortDirection.None) {
						colorder.Add( new RowSort(gc.DataIndex, gc.SortDirection));
						
						if (gc == firstgroup) firstgroup = null;
					}
				}
				
				// For example, groups [A(None), B(Desc)] with sort [C(Asc)] give the ordering A
				// asc, B desc, C asc in row grouping, and B desc, A asc, C asc in merge grouping.
				if (firstgroup != null) colorder.Insert(mGrouping.GroupMode == GroupMode.RowGrouping ? 0 : colorder.Count, new RowSort(firstgroup.DataIndex, SortDirection.Ascending));
			}

			IComparer groupingcomparer = new RowComparer(colorder.ToArray(), new T4Grid.CustomCompareRowsHandler(mGrid.CustomCompareRows));

			// Sort columns come after the group keys, so they only order rows within a group.
			foreach (GridColumn gc in mCurrentSort) {
				colorder.Add( new RowSort(gc.DataIndex, gc.SortDirection));
			}

			IComparer sortcomparer = new RowComparer(colorder.ToArray(), new T4Grid.CustomCompareRowsHandler(mGrid.CustomCompareRows));

			// The lock stops producers from changing the index while the display set is rebuilt.
			// FlushBuffer runs first so queued changes are included.
			lock (mIndexedRows.SyncRoot) {
				FlushBuffer();
				
				if (mGrouping.GroupMode == GroupMode.SortedMergeGrouping && mGrouping.Columns.Length > 0) {
					mDisplayRows = new TreeSet(sortcomparer, this.mGrouping);
				} else if (mGrouping.GroupMode == GroupMode.MergeGrouping) {
					mDisplayRows = new TreeSet(sortcomparer, new Grouping());
				} else {
					mDisplayRows = new TreeSet(sortcomparer, this.mGrouping);
				}

				foreach (IDataRow r in mGridRows) {

					// Rows are re-filtered here even when ReSort(false) is called, because every
					// row passes through AddDisplayRow.
					if (!Grouping.IsEmpty) Grouping.AddRow(r);
					AddDisplayRow(r);
				}
			}

			// If the grouping has changed then the selected
			// or focused rows may no longer be visible so
			// clear them.

			if (null != focusedrow && mDisplayRows.ContainsRow(focusedrow.DataRow))
				this.mGrid.FocusRow(focusedrow);
			else
				this.mGrid.FocusRow(null);

			this.mGrid.SelectRows(selected);

			// Counts the indexed rows, not mGridRows.
			mGrid.OnRowCountChanged(mIndexedRows.Count, mDisplayRows.RowCount);
			mGrid.OnFilterSortChanged(new EventArgs());
		}


		/// <summary>
		/// Sets the sorting columns used by this collection against the data.
		/// </summary>
		/// <param name="sortcols">T4Grid.GridColumn[] containing the columns to sort in order of precedence by.</param>
		public void SetSortColumns(GridColumn[] sortcols) {
			// Get rid of any grouped columns that may have been passed in
			// since sorting the the results of the grouping.
			ArrayList sorted = new ArrayList();
			// Grouped columns are dropped because ReSort already places them ahead of the sort
			// columns.
			foreach (GridColumn gc in sortcols) {
				if (!gc.IsGrouped)
					sorted.Add(gc);
			}
			sortcols = (GridColumn[]) sorted.ToArray(typeof(GridColumn));

			this.mCurrentSort = sortcols;

			// Resort the rows
			if (mBeginSortCounter == 0) ReSort(false);
		}


		/// <summary>
		/// Sets the group columns used by this collections row data.
		/// </summary>
		/// <param name="groupcols">Array of DALLEDEX.T4Grid.GridColumn that are the columns to group by.</param>
		public void SetGroupColumns(GridColumn[] groupcols) {
			// Only row grouping keeps a group row height and collapse mode. Merge modes use height
			// 0 and start expanded.
			if (this.mGrid.GroupMode == GroupMode.RowGrouping) {
				this.mGrouping = new Grouping(groupcols, mGrid.GroupMode, mGrid.GroupRowHeight, mGrid.GroupCollapseMode);
			} else if (mGrid.GroupMode == GroupMode.MergeGrouping || mGrid.GroupMode == GroupMode.SortedMergeGrouping) {
				this.mGrouping = new Grouping(groupcols, mGrid.GroupMode, 0, GroupCollapseMode.DefaultExpanded);
			} else {
				mGrouping = new Grouping();
			}
			if (mBeginSortCounter == 0)
				ReSort();
		}


		/// <summary>
		/// Sets the sorting and grouping columns of the collection all at once and does
		/// a single resort resulting in optimal performance.
		/// </summary>
		/// <param name="sortcols">Array of DALLEDEX.T4Grid.GridColumn columns to sort the collection by.</param>
		/// <param name="groupcols">Array of DALLEDEX.T4Grid.GridColumn columns to group this collections row data by.</param>
		public void SetSortAndGroupColumns(GridColumn[] sortcols, GridColumn[] groupcols) {

			// Get rid of any grouped columns that may have been passed in
			// since sorting the the results of the grouping.
			ArrayList sorted = new ArrayList();
			foreach (GridColumn gc in sortcols) {
				if (!gc.IsGrouped)
				    sorted.Add(gc);
			}
			sortcols = (GridColumn[]) sorted.ToArray(typeof(GridColumn));
			this.mCurrentSort = sortcols;

			// Build the grouping
			if (this.mGrid.GroupMode == GroupMode.RowGrouping) {
				// When the grouping is unchanged, a copy is built from the current grouping and
				// the current group row height is passed in.
				if (null != mGrouping && mGrouping.IsSameGrouping(groupcols, mGrid.GroupMode, mGrid.GroupCollapseMode)) {
					mGrouping = new Grouping(mGrouping, mGrid.GroupRowHeight);
				} else {
					this.mGrouping = new Grouping(groupcols, mGrid.GroupMode, mGrid.GroupRowHeight, mGrid.GroupCollapseMode);
				}
			} else if (mGrid.GroupMode == GroupMode.MergeGrouping || mGrid.GroupMode == GroupMode.SortedMergeGrouping) {
				this.mGrouping = new Grouping(groupcols, mGrid.GroupMode, 0, GroupCollapseMode.DefaultExpanded);
			} else {
				mGrouping = new Grouping();
			}

			if (mBeginSortCounter == 0)
				ReSort();
		}


		/// <summary>
		/// Returns the column index of the current column index used for indexing for fast FindRow
		/// operations.
		/// </summary>
		/// <returns>The column index on the collection currently being used to fast find.</returns>
		public int GetFindIndex() {
			return this.mFindIndex;
		}


		/// <summary>
		/// Sets the column index used to fast find from.  The specified column is indexed for optimized
		/// find row operation.
		/// </summary>
		/// <param name="index">The column index on the collection dataar rows to index from for fast finds.</param>
		public void SetFindIndex(int index) {
			// Setting the same column again leaves the index as it is.
			if (index == this.mFindIndex) return;

			lock (mIndexedRows.SyncRoot) {
				this.mIndexedRows.Clear();
				this.mFindIndex = index;

				foreach (IDataRow row in mGridRows) {
					object findvalue = mFindIndex >= 0 ? row[mFindIndex] : row.RowId;
					// Key values must be unique. A repeated value throws and ends the rebuild.
					if (mIndexedRows.ContainsKey(findvalue)) {
						throw new ApplicationException("Indexing is turned on. Row must have a unique value in the indexed data value.");
					}
					this.mIndexedRows[findvalue] = row;
				}
			}
		}


		/// <summary>
		/// Collapses all groups in the datacollection.
		/// </summary>
		public void CollapseAllGroups() {
			
			if (mDisplayRows is IGroupedCollection) {
				((IGroupedCollection)mDisplayRows).CollapseAllGroups();
			} else {
				TreeSet treeset = mDisplayRows as TreeSet;
				// Expanding first means every group row is listed in the display set before
				// collapsing starts.
				ExpandAllGroups();
				foreach (DataRow row in mDisplayRows) {
					if (row.StartsGroup >= 0) {
						// Levels are collapsed from the deepest up to the level this row starts,
						// so outer collapses happen last.
						for (int i = mGrouping.Levels - 1; i >= row.StartsGroup; i--) {
							GroupId groupid = mGrouping.GetGroupLevelId(row, i);
							if (!mGrouping.IsCollapsed(groupid)) {
								// Raise event allowing user to cancel the collapse request
								GroupRowCollapsibleEventArgs e = new GroupRowCollapsibleEventArgs(this, new GridRow(mGrid, row), i);
								mGrid.OnGroupRowCollapsible(e);
								// The handler can veto each level separately.
								if (e.CanCollapse)
									treeset.CollapseGroup(row, i);
							}
						}
					}
				}				
			}
		}


		/// <summary>
		/// Expands all groups in the data collection.
		/// </summary>
		public void ExpandAllGroups() {
			
			if (mDisplayRows is IGroupedCollection) {
				((IGroupedCollection) mDisplayRows).ExpandAllGroups();
			} else {
				TreeSet treeset = mDisplayRows as TreeSet;
				foreach (DataRow row in mDisplayRows) {
					if (row.StartsGroup >= 0) {
						// Outer levels are expanded before inner ones, starting at the level this
						// row begins.
						for (int i = row.StartsGroup; i < mGrouping.Levels; i++) {
							GroupId groupid = mGrouping.GetGroupLevelId(row, i);
							if (mGrouping.IsCollapsed(groupid)) {
								// Raise event allowing user to cancel the collapse request
								GroupRowCollapsibleEventArgs e = new GroupRowCollapsibleEventArgs(this, new GridRow(mGrid, row), i);
								mGrid.OnGroupRowCollapsible(e);
								if (e.CanCollapse)
									treeset.ExpandGroup(row, i);
							}
						}		
					}
				}
			}
		}


		/// <summary>
		/// Returns the rows of the display collection within the specified range of offset
		/// and height.  The rows do not have ot be a fill collection of all the rows within the
		/// specified range; if the collection encounters a null child in the tree during the
		/// fetch for the requested range, the collection will return the remainder of the rows
		/// up to the height regardless of no row children were found.
		/// </summary>
		/// <param name="offset">A reference long representing the offset wanting to be fetched.  If returned
		/// value does not equal to the passed in value then 1 or more of the requested rows were missing due
		/// to null element exceptions in the underlying tree.</param>
		/// <param name="height">Height of range to fetch rows for.</param>
		/// <returns>An IDataRow[] array containing the rows fetch within the specified range.</returns>
		public IDataRow[] GetDisplayRows(ref int offset, int height) {
			// offset is in/out. The collection may return a different offset when the requested
			// range has gaps.
			return mDisplayRows.GetRowRange(ref offset, height);
		}


		/// <summary>
		/// Returns the first row in the display row collection.
		/// </summary>
		/// <returns>An IDataRow reference to the first row; may be null.</returns>
		public IDataRow GetFirstDisplayRow() {
			if (mDisplayRows.RowCount > 0) {
				return mDisplayRows[0];
			}
			return null;
		}


		/// <summary>
		/// Returns the last row in the display row collection.
		/// </summary>
		/// <returns>An IDataRow reference to the last row; may be null.</returns>
		public IDataRow GetLastDisplayRow() {
			if (mDisplayRows.RowCount > 0) {
				return mDisplayRows[mDisplayRows.RowCount - 1];
			}
			return null;
		}
		

		/// <summary>
		/// Returns the offset to the specified row in the display collection.
		/// </summary>
		/// <param name="row">An IDataRow reference to the row to get the offset for.</param>
		/// <returns>A long representing the offset to the specified row.</returns>
		public int GetHeightToRow(IDataRow row) {
			return mDisplayRows.GetHeightToRow(row);
		}
		

		/// <summary>
		/// Gets the next row from the display collection after the specified row.
		/// </summary>
		/// <param name="row">An IDataRow which is used to find the next data row in sequence from.</param>
		/// <returns>An IDataRow reference to the next row or null of the row can not be found.</returns>
		public IDataRow GetNextDisplayRow(IDataRow row) {
			return mDisplayRows.GetNextRow(row);
		}


		/// <summary>
		/// Gets the previous row from the display collection after the specified row.
		/// </summary>
		/// <param name="row">An IDataRow which is used to find the previous data row in sequence from.</param>
		/// <returns>An IDataRow reference to the previous row or null of the row can not be found.</returns>
		public IDataRow GetPreviousDisplayRow(IDataRow row) {
			return mDisplayRows.GetPreviousRow(row);
		}
		

		/// <summary>
		/// Gets rows from the display collection between the two rows passed in.
		/// </summary>
		/// <param name="row1">IDataRow starting row.</param>
		/// <param name="row2">IDataRow ending row.</param>
		/// <returns>IDataRow[] array containing the rows between and including the rows passed in.</returns>
		public IDataRow[] GetRowsBetween(IDataRow row1, IDataRow row2) {
			return mDisplayRows.GetRowsBetween(row1, row2);
		}


		/// <summary>
		/// This method checks if the passed in IDataRow is part of the current display row collection. 
		/// If this method returns false then the row is being currently filtered from the display row collection.
		/// </summary>
		/// <param name="row">IDataRow used to check if its in the display collection.</param>
		/// <returns>Return true of the row is part of the display row collection else returns false.</returns>
		public bool IsRowDisplayed(IDataRow row) {
			return mDisplayRows.ContainsRow(row);
		}


		/// <summary>
		/// This method checks if the passed in IDataRow is part of the current display row collection. 
		/// If this method returns true then the row is being currently filtered from the display row collection.
		/// </summary>
		/// <param name="row">IDataRow used to check if its in the display collection.</param>
		/// <returns>Return true if the row is being filtered, else returns false.</returns>
		public bool IsRowFiltered(IDataRow row) {
			return !mDisplayRows.ContainsRow(row);
		}


		/// <summary>
		/// Compares the two passed in rows against the current sort rules.
		/// </summary>
		/// <param name="row1">IDataRow used in the comparison.</param>
		/// <param name="row2">IDataRow used in the comparison.</param>
		/// <returns>Returns RowCompareState.Before if the first row evaluates less then the second or
		/// RowCompareState.After if the first row evaluates greater then the second or
		/// RowCompareState.Equal if the rows evaluate to equal on the this collections sort rules.</returns>
		public int CompareRows(IDataRow row1, IDataRow row2) {
			return mDisplayRows.RowComparer.Compare(row1, row2);
		}


		/// <summary>
		/// Finds the first row that has the specified SortedIndexValue as its
		/// SortRowIndex value.
		/// </summary>
		/// <param name="value">Value to search for.</param>
		/// <returns>The first row found matching the value or null if the value cannot be matched.</returns>
		public IDataRow FindRow(object value) {
			// Value lookup only works with a key column. Without one, null is returned.
			if (mFindIndex < 0) {
				Tracing.ErrorTrace("DataManager.FindRow(), Indexing is not enabled.");
				return null;
			}

			if (value == null) {
				Tracing.ErrorTrace("DataManager.FindRow(), Find value cannot be null.");
				return null;
			}

			// An unknown key returns null.
			return this.mIndexedRows[value] as IDataRow;
		}


		/// <summary>
		/// Returns all the rows under the specified groups in the display collection.
		/// </summary>
		/// <param name="row">The starting group row.</param>
		/// <param name="level">Grouping level to return rows for.</param>
		/// <returns>An array of IDataRow containing the rows under the specified group.</returns>
		public IDataRow[] GetDisplayGroupRows(IDataRow row, int level) {
			
			if (mGrouping.GroupMode == GroupMode.MergeGrouping || mGrouping.GroupMode == GroupMode.SortedMergeGrouping) {
				GroupRowInfo gri = GetDisplayGroupRows2(row, level);
				IDataRow[] rows = new IDataRow[gri.GroupRows.Length];
				for (int i = 0; i < gri.GroupRows.Length; i++) {
					rows[i] = gri.GroupRows[i];
				}
				return rows;
			} else if (mGrouping.GroupMode == GroupMode.RowGrouping) {
				TreeSet rowtree = this.mDisplayRows as TreeSet;

				if (rowtree == null || mGrouping.IsEmpty) return new IDataRow[0];

				// A level past the deepest is clamped to the deepest level.
				if (level >= mGrouping.Levels) level = mGrouping.Levels - 1;

				IDataRow startingrow = rowtree.GetRowStaringGroup((DataRow)row, level);

				if (null == startingrow) return new IDataRow[0];

				return rowtree.GetGroupRows(startingrow, level);
			} else {
				return new IDataRow[0];
			}
		}


		/// <summary>
		/// Gets the one row that are the start of the display group of the specified row and level.
		/// To get the group rows for the specified group level you can pass the reuslt of this method
		/// into the GetDisplayGroupRows method.
		/// </summary>
		/// <param name="row">The end row of the group.</param>
		/// <param name="level">The level of the group to get the start on.</param>
		/// <returns>An array of IDataRow containing the rows under the specified group.</returns>
		public IDataRow GetRowStartingDisplayGroup(IDataRow row, int level) {
			if (mGrouping.GroupMode == GroupMode.MergeGrouping || mGrouping.GroupMode == GroupMode.SortedMergeGrouping) {
				GroupRowInfo gri = GetDisplayGroupRows2(row, level);
				if (gri.GroupRows.Length > 0)
					return gri.GroupRows[0];
				else
					return null;
			} else {
				return null;
			}
		}


		/// <summary>
		/// Gets the group rows for the specified row and level.
		/// </summary>
		/// <param name="row">IDataRow used to base the group session on.</param>
		/// <param name="level">Level of grouping to get rows for.</param>
		/// <returns>An IDataRow[] containing the group rows.</returns>
		public IDataRow[] GetGroupRows(IDataRow row, int level) {
			// Sorted merge grouping has one meaningful level, so any level requested is treated as
			// 0.
			if (mGrouping.GroupMode == GroupMode.SortedMergeGrouping) {
				level = 0;
			}
			// An out-of-range level or no grouping returns an empty array, not null.
			if (mGrouping.IsEmpty || level >= mGrouping.Levels) return new IDataRow[0];

			GroupId groupid = mGrouping.GetGroupLevelId(row, level);

			// The result is copied so callers cannot change the grouping's own storage.
			List<IDataRow> grouprows = new List<IDataRow>(mGrouping.GetGroupRows(groupid));
			
			return grouprows.ToArray();
		}
		
		
		public GroupRowInfo GetDisplayGroupRows2(IDataRow row, int level) {
			if (mDisplayRows is IGroupedCollection) {
				return ((IGroupedCollection)mDisplayRows).GetGroupRowInfo(row, level);
			} else if (mDisplayRows is TreeSet) {
				TreeSet treeset = mDisplayRows as TreeSet;
				if (mGrouping.IsEmpty) return GroupRowInfo.Empty;
				// A comparer limited to the group keys up to this level finds the run of adjacent
				// equal rows in the display tree.
				IComparer groupcomparer = mGrouping.GetGroupComparer(level, new T4Grid.CustomCompareRowsHandler(mGrid.CustomCompareRows));
				GroupRowInfo gri = treeset.GetGroupRows(groupcomparer, row);
				if (null == gri) return GroupRowInfo.Empty;
				return gri;
			}
			return GroupRowInfo.Empty;
		}
		

		/// <summary>
		/// Returns the count of child rows in the specified group hierarchy
		/// within the current display collection.
		/// </summary>
		/// <param name="row">The end row of the group.</param>
		/// <param name="grouplevel">The grouping level to get the count of row rows for.</param>
		/// <returns>The number of rows in the specified group height</returns>
		public int GetVisibleGroupRowCount(IDataRow row, int grouplevel) {
			if (null == row) return 0;
			if (this.mDisplayRows is IGroupedCollection) {
				return (this.mDisplayRows as IGroupedCollection).GetGroupRowCount(row, grouplevel);
			} else {
				Tracing.ErrorTrace("DataManager.GetVisibleGroupRowCount(), This method not supported when display row collection does not implement IGroupedCollection.");
				return 0;
			}
		}


		public void DumpTree() {
		}


		/// <summary>
		/// Validates and adds the specified row to the display collection. Runs grid filter
		/// to determine if the row should actually be added.
		/// </summary>
		/// <param name="row">DataRow to add to the display collection</param>
		/// <returns>Boolean representing whether the row was added to the display collection.</returns>
		private bool AddDisplayRow( IDataRow row ) {

			bool filter = false;
			GridRow gridrow = new GridRow(mGrid, row);
			if (null != mRowFilter) {
				filter = mRowFilter.IsFiltered(gridrow);
			}
			// The grid's custom filter gets the row and the result of the row filter, and its
			// answer decides.
			filter = mGrid.CustomFilterGridRow(gridrow, filter);

			if (!filter) {
				// IsVisible is set before insertion. The tree's group handling may read it.
				row.IsVisible = true;				
				try {
					mDisplayRows.AddRow(row);
				} catch (Exception ex) {
					Tracing.ErrorTrace("DataManager.AddDisplayRow(), {0}", ex);
					mGrouping.DumpGroupingToTrace();
					((RowComparer)mDisplayRows.RowComparer).DumpSortToTrace();
					Tracing.ErrorTrace(" mDisplayRows.ContainsRow() = {0}", mDisplayRows.ContainsRow(row));
					Tracing.ErrorTrace(" mIndexedRows.Contains() = {0}", mIndexedRows.Contains(row[mFindIndex]));
					Tracing.ErrorTrace(" row.IsVisible = {0}", row.IsVisible);
				}

				// Once the visible limit is exceeded, the last row in display order is dropped.
				// This can be the row just added.
				if (mGrid.VisibleRowLimit > 0 && this.mDisplayRows.RowCount > mGrid.VisibleRowLimit) {
					this.mDisplayRows.RemoveRow(this.mDisplayRows.GetLastRow());
				}
				return true;
			} else {
				row.IsVisible = false;
				return false;
			}
		}


		private bool CheckFilter( IDataRow row ) {
			bool filter = false;
			GridRow gridrow = new GridRow(mGrid, row);
			if (null != mRowFilter) {
				filter = mRowFilter.IsFiltered(gridrow);
			}
			filter = mGrid.CustomFilterGridRow(gridrow, filter);
			return filter;
		}

		#region Debug Methods

		public void DumpGroupingToTrace() {
			mGrouping.DumpGroupingToTrace();
		}
		#endregion

	} // class DataManager
} // namespace
