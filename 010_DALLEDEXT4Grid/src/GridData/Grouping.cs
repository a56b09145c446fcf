/*
 * Holds a grid's group-by setup (columns, mode, group row height, collapse mode) with the rows
 * filed under each GroupId and the set of ids whose collapse state differs from the mode's
 * default. Rows are filed under one id per grouping level, or only under the first-level id in
 * SortedMergeGrouping mode, and RemoveRow drops a group and its flag once it is empty.
 * GetGroupComparer builds per-level comparers on first use and caches them until Reset. Ids are
 * built from the row's values at the grouping columns' data indexes, with null wherever an index
 * is unusable.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.T4Grid.GridData
{
	sealed class Grouping
	{
		// Members ///////////////////////////////////////////////////////////////////

		HashSet<GroupId> mCollapsedGroups = new HashSet<GroupId>();
		/// <summary>
		/// In GroupCollapsed mode this set holds the collapsed ids; in the other mode it holds the
		/// expanded ones, so an id absent from it counts as collapsed.
		/// </summary>
		Dictionary<GroupId, RowGroup> mRowGroups = new Dictionary<GroupId, RowGroup>();

		GroupMode mGroupMode;
		readonly GridColumn[] mGroupCols;
		readonly int[] mIndicies;
		readonly int mRowHeight;
		GroupCollapseMode mGroupCollapseMode;

		/// <summary>
		/// Cache indexed by level; a null slot means that level's comparer has not been built yet.
		/// </summary>
		GroupComparer[] mGroupComparers;


		// Constructors //////////////////////////////////////////////////////////////

		public Grouping()
		{
			mGroupMode = GroupMode.NoGrouping;
			mGroupCols = new GridColumn[0];
			mIndicies = new int[0];
			mRowHeight = 0;
			mGroupComparers = new GroupComparer[0];
		}

		public Grouping(GridColumn[] groupcols, GroupMode mode, int grouprowheight, GroupCollapseMode collapsemode)
		{
			mGroupMode = mode;
			mGroupCols = groupcols;
			mRowHeight = grouprowheight;
			mGroupCollapseMode = collapsemode;

			List<int> indexes = new List<int>();
			foreach (GridColumn col in groupcols)
			{
				indexes.Add(col.DataIndex);
			}
			mIndicies = indexes.ToArray();
			mGroupComparers = new GroupComparer[mGroupCols.Length];
		}


		/// <summary>
		/// Copies setup and collapse flags but not the filed rows, and starts with an empty
		/// comparer cache so comparers are rebuilt for the copy.
		/// </summary>
		public Grouping(Grouping copy, int grouprowheight)
		{
			mGroupMode = copy.mGroupMode;
			mGroupCols = copy.mGroupCols;
			mRowHeight = grouprowheight;
			mGroupCollapseMode = copy.mGroupCollapseMode;

			mIndicies = copy.mIndicies;
			mGroupComparers = new GroupComparer[mGroupCols.Length];

			foreach (GroupId grpid in copy.mCollapsedGroups)
			{
				mCollapsedGroups.Add(grpid);
			}
		}


		// Public Methods ////////////////////////////////////////////////////////////

		public void DumpGroupingToTrace()
		{
			Tracing.InfoTrace("Grouping.DumpGroupingToTrace()");
			Tracing.InfoTrace("------------------------------");
			Tracing.InfoTrace(" Group Cols:");
			foreach (GridColumn col in mGroupCols)
			{
				Tracing.InfoTrace("   ColName: {0, 10} DataIndex: {1, 10}", col.Name, col.DataIndex);
			}
		}


		/// <summary>
		/// Empties the comparer cache so the next GetGroupComparer call builds fresh comparers,
		/// including with a new callback.
		/// </summary>
		public void Reset()
		{
			mGroupComparers = new GroupComparer[mGroupCols.Length];
		}


		/// <summary>
		/// Unlike Equals, group row height is not compared here; columns match by data index and
		/// sort direction, in order.
		/// </summary>
		public bool IsSameGrouping(GridColumn[] groupcols, GroupMode mode, GroupCollapseMode collapsemode)
		{
			if (mode != mGroupMode || groupcols.Length != mGroupCols.Length || collapsemode != mGroupCollapseMode)
			{
				return false;
			}
			for (int i = 0; i < mGroupCols.Length; i++)
			{
				if (groupcols[i].DataIndex != mGroupCols[i].DataIndex || groupcols[i].SortDirection != mGroupCols[i].SortDirection)
				{
					return false;
				}
			}
			return true;
		}

		public override bool Equals(object obj)
		{
			Grouping grouping = obj as Grouping;
			if (grouping == null)
			{
				return false;
			}
			if (grouping.mGroupMode != mGroupMode || grouping.mGroupCols.Length != mGroupCols.Length ||
				grouping.mRowHeight != mRowHeight || grouping.mGroupCollapseMode != mGroupCollapseMode)
			{
				return false;
			}
			for (int i = 0; i < mGroupCols.Length; i++)
			{
				if (grouping.mGroupCols[i].DataIndex != mGroupCols[i].DataIndex ||
					grouping.mGroupCols[i].SortDirection != mGroupCols[i].SortDirection)
				{
					return false;
				}
			}

			return true;
		}

		public void AddRow(IDataRow row)
		{
			if (mGroupMode == GroupMode.SortedMergeGrouping)
			{
				// Merged grouping files each row only under its first-level id.
				GroupId id = GetGroupLevelId(row, 0);
				if (mRowGroups.ContainsKey(id))
				{
					mRowGroups[id].AddRow(row);
				}
				else
				{
					mRowGroups[id] = new RowGroup(id);
					mRowGroups[id].AddRow(row);
				}
			}
			else
			{
				// A row with grouping values A and B is filed under [A] and under [A, B], so each
				// level's group lists all its rows.
				for (int i = 0; i < mGroupCols.Length; i++)
				{
					GroupId id = GetGroupLevelId(row, i);
					if (mRowGroups.ContainsKey(id))
					{
						mRowGroups[id].AddRow(row);
					}
					else
					{
						mRowGroups[id] = new RowGroup(id);
						mRowGroups[id].AddRow(row);
					}
				}
			}
		}


		public void RemoveRow(IDataRow row)
		{
			if (GroupMode == GroupMode.SortedMergeGrouping)
			{
				GroupId id = GetGroupLevelId(row, 0);
				if (mRowGroups.ContainsKey(id))
				{
					mRowGroups[id].RemoveRow(row);
					// An emptied group is dropped along with its flag, so a later group with the
					// same id starts in the default collapse state.
					if (mRowGroups[id].RowCount == 0)
					{
						mRowGroups.Remove(id);
						// Remove collapsed flag
						if (mCollapsedGroups.Contains(id))
						{
							mCollapsedGroups.Remove(id);
						}
					}
				}
			}
			else
			{
				for (int i = 0; i < mGroupCols.Length; i++)
				{
					GroupId id = GetGroupLevelId(row, i);
					if (mRowGroups.ContainsKey(id))
					{
						mRowGroups[id].RemoveRow(row);
						if (mRowGroups[id].RowCount == 0)
						{
							mRowGroups.Remove(id);
							// Remove collapsed flag
							if (mCollapsedGroups.Contains(id))
							{
								mCollapsedGroups.Remove(id);
							}
						}
					}
				}
			}
		}

		public IDataRow[] GetGroupRows(GroupId grpid)
		{
			if (mRowGroups.ContainsKey(grpid))
			{
				// Returns a copy, so callers can change the array without touching the group.
				return new List<IDataRow>(mRowGroups[grpid].Rows).ToArray();
			}
			return new IDataRow[0];
		}


		public void ClearRows()
		{
			// Collapse flags survive, so groups that come back with the same ids keep their state.
			mRowGroups = new Dictionary<GroupId, RowGroup>();
		}

		public GroupComparer GetGroupComparer(int level, T4Grid.CustomCompareRowsHandler customcomparer)
		{
			if (mGroupMode == GroupMode.SortedMergeGrouping)
			{
				// Just want the uppermost level comparer for merged grouping
				level = mGroupCols.Length - 1;
			}
			else
			{
				// Other modes clamp the level into 0..Length-1; e.g. level 5 with two group
				// columns becomes 1.
				level = Math.Max(0, level);
				level = Math.Min(level, mGroupCols.Length - 1);
			}

			// Checked after the level is fixed but before the cache lookup, because with no group
			// columns the level is -1 and would index outside the cache.
			if (mGroupCols.Length == 0)
			{
				return new GroupComparer();
			}

			// A cached comparer keeps the callback given when it was built; later callbacks take
			// effect only after Reset.
			if (mGroupComparers[level] != null)
			{
				return mGroupComparers[level];
			}

			// Build sort
			ArrayList sortlist = new ArrayList();

			GridColumn firstsortedcol = mGroupCols[0];
			for (int i = 0; i <= level; i++)
			{
				GridColumn col = mGroupCols[i];
				if (col.SortDirection != SortDirection.None)
				{
					sortlist.Add(new RowSort(col.DataIndex, col.SortDirection));
					if (col == firstsortedcol)
					{
						firstsortedcol = null;
					}
				}
			}

			// Ensure all groups are broken up at least by the first group, even if not sorted.
			if (firstsortedcol != null)
			{
				// E.g. columns [A unsorted, B descending] at level 1 give sorts [B descending, A
				// ascending].
				sortlist.Add(new RowSort(firstsortedcol.DataIndex, SortDirection.Ascending));
			}

			mGroupComparers[level] = new GroupComparer((RowSort[])sortlist.ToArray(typeof(RowSort)), customcomparer);
			return mGroupComparers[level];
		}


		public override int GetHashCode()
		{
			return base.GetHashCode();
		}



		// Properities ///////////////////////////////////////////////////////////////

		public GroupMode GroupMode
		{
			get { return mGroupMode; }
		}

		public int GroupCount
		{
			get { return mRowGroups.Count; }
		}

		public bool IsEmpty
		{
			// True when no group columns are set, whatever the mode.
			get { return mGroupCols.Length == 0; }
		}


		public GridColumn[] Columns
		{
			get { return mGroupCols; }
		}

		public int Levels
		{
			get { return mGroupCols.Length; }
		}


		public int GroupRowHeight
		{
			get { return mRowHeight; }
		}

		public bool IsCollapsed(GroupId grouplevelid)
		{
			if (mGroupCollapseMode == GroupCollapseMode.GroupCollapsed)
			{
				return mCollapsedGroups.Contains(grouplevelid);
			}
			// GroupExpanded
			return !mCollapsedGroups.Contains(grouplevelid);
		}

		/// <summary>
		/// SetCollapsed and SetExpanded add or remove the id according to the collapse mode so
		/// IsCollapsed reports the requested state; repeating a call changes nothing.
		/// </summary>
		public void SetCollapsed(GroupId grouplevelid)
		{
			if (mGroupCollapseMode == GroupCollapseMode.GroupCollapsed)
			{
				if (!mCollapsedGroups.Contains(grouplevelid))
				{
					mCollapsedGroups.Add(grouplevelid);
				}
			}
			else // GroupExpanded
			{
				if (mCollapsedGroups.Contains(grouplevelid))
				{
					mCollapsedGroups.Remove(grouplevelid);
				}
			}			
		}

		public void SetExpanded(GroupId grouplevelid)
		{
			if (mGroupCollapseMode == GroupCollapseMode.GroupCollapsed)
			{
				if (mCollapsedGroups.Contains(grouplevelid))
				{
					mCollapsedGroups.Remove(grouplevelid);
				}
			}
			else // GroupExpanded
			{
				if (!mCollapsedGroups.Contains(grouplevelid))
				{
					mCollapsedGroups.Add(grouplevelid);
				}
			}
		}


		/// <summary>
		/// Returns the column's position among the group columns, which is its grouping level, or
		/// -1 if it is not grouped.
		/// </summary>
		public int GetColumnGroupLevel(GridColumn col)
		{
			for (int i = 0; i < mGroupCols.Length; i++)
			{
				if (col == mGroupCols[i])
				{
					return i;
				}
			}
			return -1;
		}


		public GroupId GetGroupId(IDataRow row)
		{
			ArrayList id = new ArrayList();
			for (int i = 0; i < mIndicies.Length; i++)
			{
                // An index that is negative or past the row's last field yields null, so the id
                // has one value per group column.
                if (mIndicies.Length > i && mIndicies[i] >= 0 && row.RowData.FieldCount > mIndicies[i])
				{
					id.Add(row.RowData[mIndicies[i]]);
				}
				else
				{
					id.Add(null);
				}
			}
			return new GroupId(id.ToArray());
		}


		public object[] GetGroupValues(IDataRow row, int level)
		{
			ArrayList id = new ArrayList();
			// Same value rule as GetGroupId, but for levels 0..level; levels beyond the group
			// columns also give null.
			for (int i = 0; i <= level; i++)
			{
                if (mIndicies.Length > i && mIndicies[i] >= 0 && row.RowData.FieldCount > mIndicies[i])
				{
					id.Add(row.RowData[mIndicies[i]]);
				}
				else
				{
					id.Add(null);
				}
			}
			return id.ToArray();
		}


		public GroupId GetGroupLevelId(IDataRow row, int level)
		{
			ArrayList id = new ArrayList();
			// Builds the id for levels 0..level, e.g. level 1 gives two values; AddRow uses it as
			// the key for filing rows.
			for (int i = 0; i <= level; i++)
			{
                if (mIndicies.Length > i && mIndicies[i] >= 0 && row.RowData.FieldCount > mIndicies[i])
				{
					id.Add(row.RowData[mIndicies[i]]);
				}
				else
				{
					id.Add(null);
				}
			}
			return new GroupId(id.ToArray());
		}


		public int ComapreRowToId(GroupId id, IDataRow row)
		{
			int result = 0;
			// An id deeper than the grouping cannot be matched, so it is reported and treated as
			// equal.
			if (id.Level >= mIndicies.Length)
			{
				Tracing.ErrorTrace("Grouping.CompareRowToId(), Grouping level > grouped indexes. Level: {0}, index count: {1}", id.Level, mIndicies.Length);
				return 0;
			}
			for (int i = 0; i <= id.Level; i++)
			{
				IComparable vl = id[i] as IComparable;
				if (mIndicies[i] >= row.RowData.FieldCount)
				{
					Tracing.ErrorTrace("Grouping.CompareRowToId(), Group index {0} is outside bounds of row data. Row Data length: {1}", mIndicies[i], row.RowData.FieldCount);
				}
				// Reads through the row's own indexer; a bad index counts as null, after the trace
				// above.
				IComparable vr = (mIndicies[i] >= 0 && mIndicies[i] < row.RowData.FieldCount) ? row[mIndicies[i]] as IComparable : null;
				// Nulls sort before values and the first differing level decides; no sort
				// direction is applied here.
				if (vl != null && vr != null)
				{
					result = vl.CompareTo(vr);
				}
				else if (vl == null && vr == null)
				{
					result = 0;
				}
				else if (vl == null && vr != null)
				{
					result = -1;
				}
				else if (vl != null && vr == null)
				{
					result = 1;
				}
				if (result != 0)
				{
					return result;
				}
			}
			return result;
		}
	}
}
