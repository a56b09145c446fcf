using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Collections.Generic;

namespace DALLEDEX.T4Grid
{
    public partial class T4Grid
    {
        #region InitializeGridStyles() =========================================================================
        private void InitializeGridStyles()
        {
            Style gridstyle = new Style("Grid");
            mStyleCollection.Add(gridstyle.Name, gridstyle);
            gridstyle.AllMargins = 2;
            gridstyle.BackColor = Color.White;
            gridstyle.ForeColor = Color.Black;
            gridstyle.TextAlignment = TextAlignment.GeneralMiddle;
            gridstyle.WordWrap = false;

            gridstyle = new Style("Row");
            mStyleCollection.Add(gridstyle.Name, gridstyle);

            gridstyle = new Style("ColumnHeader");
            mStyleCollection.Add(gridstyle.Name, gridstyle);
            gridstyle.BackColor = SystemColors.ControlLight;

            gridstyle = new Style("RowHeader");
            mStyleCollection.Add(gridstyle.Name, gridstyle);
            gridstyle.BackColor = SystemColors.ControlLight;

            gridstyle = new Style("SelectedRow");
            mStyleCollection.Add("SelectedRow", gridstyle);
            gridstyle.BackColor = SystemColors.Highlight;
            gridstyle.ForeColor = SystemColors.HighlightText;

            gridstyle = new Style("GroupRow");
            mStyleCollection.Add("GroupRow", gridstyle);
            gridstyle.BackColor = SystemColors.ControlLight;

            gridstyle = new Style("Focused");
            mStyleCollection.Add("Focused", gridstyle);
        }
        #endregion
        #region private Methods ================================================================================
        #region Size Methods
        private Rectangle GetCellRectangle(GridData.IDataRow row, GridColumn col)
        {
            Rectangle cellrec = Rectangle.Empty;

            if (!col.Visible || mDataMgr.IsRowFiltered(row)) return cellrec;

            Rectangle scrollableareaRect = GetScrollableRect();
            Rectangle rightFrozenColRect = GetRightFrozenColumnRect();

            int rowTopPosition = scrollableareaRect.Top
                                     + (mDataMgr.GetHeightToRow(row)
                                     - VerticalScrollPosition);
            int rowHeight = row.Height + 1;
            if (row.StartsGroup >= 0 && mGroupMode == GroupMode.RowGrouping)
            {
                rowTopPosition += (row.GroupedHeight - row.Height);
            }
            else if (mGroupMode == GroupMode.MergeGrouping
                || mGroupMode == GroupMode.SortedMergeGrouping)
            {
                // make sure the row passed in is the start point of the group so we can more easily calc position
                // make sure the column is frozen so we can calc the cell rectangle properly
                int level = col.IsGrouped
                                ? mDataMgr.Grouping.GetColumnGroupLevel(col)
                                : col.MergeLevel;
                if (level >= 0)
                {
                    GridData.GroupRowInfo grpInfo = mDataMgr.GetDisplayGroupRows2(row,level);
                    rowTopPosition = scrollableareaRect.Top
                                     + (grpInfo.GroupStartPosition
                                     - VerticalScrollPosition);
                    rowHeight = grpInfo.GroupHeight + (grpInfo.GroupHeight % 2 == 0 ? 2 : 1);
                }
            }

            Types.Range<int> cellxBounds = Types.Range<int>.Empty;
            foreach (RenderColumn rndcol in GetRenderColumns())
            {
                if (col == rndcol.Column) cellxBounds = rndcol.CellXBounds;
            }

            int colWidth = col.Width;
            cellrec = new Rectangle(
                               cellxBounds.Start
                             ,rowTopPosition
                             ,Types.Range.Diff(cellxBounds)
                             ,rowHeight);
            return cellrec;
        }
        private Rectangle GetVisibleGroupHeaderBounds(GridData.IDataRow row)
        {
            Rectangle scrollableRect = GetScrollableRect();
            int rowTopPosition = scrollableRect.Top
                                 + (mDataMgr.GetHeightToRow(row)
                                 - VerticalScrollPosition);
            int rowWidth = Math.Min(ClientRectangle.Width, mColumns.TotalVisibleColumnWidth());
            int rowBoundX = ClientRectangle.X + (row.StartsGroup * mGroupRowHeight);
            int rowBoundWidth = rowWidth - (row.StartsGroup * mGroupRowHeight);
            return new Rectangle(rowBoundX,rowTopPosition,rowBoundWidth,mGroupRowHeight);
        }
        #endregion
        #region EditCell Methods ===============================================================================

        private void IPopupEditor_ShowPopup(object sender, UserEdit.PopupEventArgs e)
        {
            mEditorHelper.DeregisterEditor();
        }
        private void IPopupEditor_ClosePopup(object sender, EventArgs e)
        {
            if (mActiveEditor != null)
            {
                mEditorHelper.RegisterEditor(this, mActiveEditor.Editor.Control);
            }
        }

        private void BeginEditCell()
        {
            EndEditCell(false);
            if (mFocusedRow != null && mFocusedColumn != null && mFocusedColumn.Editable)
            {
                Rectangle cellrect = GetCellRectangle(mFocusedRow, mFocusedColumn);
                UserEdit.IGridEditor editor = mEditors.GetEditor(mFocusedColumn);

                // Give User an opportunity to change/choose the editor being used for the cell.
                // Added in V3.2
                CustomGridCellEditorEventArgs evtargs = new CustomGridCellEditorEventArgs(this, new GridRow(this, mFocusedRow), mFocusedColumn, editor);
                OnCustomGridCellEditor(evtargs);
                if (evtargs.Editor == null) return; // nothing to edit

                mActiveEditor = new ActiveEditor(evtargs.Editor);
                mActiveEditor.Editor.Control.Location = cellrect.Location;
                mActiveEditor.Editor.Control.Width = cellrect.Width;

                // Register the editor to receive a 'SHOW' event.  This is to deal with a scenario that
                // even though it has received focus, the editor has closed itself (such as a combo with a dropdownlist), and
                // when closeup event arrives, it may re-show since it still believes it has focus.
                //
                // This event is caughherebyt by the EditorFocusHelper which actually passes down the event to see
                // if there is an active editor and it will send the 'SHOW' event forth.  However we now need
                // to prevent this by deregisterning the editor until after the close event has arrived.
                mEditorHelper.RegisterEditor(this, mActiveEditor.Editor.Control);
                if (mActiveEditor.Editor is UserEdit.IPopupEditor)
                {
                    ((UserEdit.IPopupEditor)mActiveEditor.Editor).ShowPopup +=new DALLEDEX.T4Grid.UserEdit.PopupEventHandler(IPopupEditor_ShowPopup);
                    ((UserEdit.IPopupEditor)mActiveEditor.Editor).PopupClosed +=new EventHandler(IPopupEditor_ClosePopup);
                }

                // ComboBoxes get their selection field sized to fit the cell
                if (mActiveEditor.Editor.Control is ComboBox)
                {
                    // 0x0153 = CB_SETITEMHEIGHT, wParam -1 addresses the selection field
                    WinAPI.User32.SendMessage(mActiveEditor.Editor.Control.Handle, 0x0153u, new IntPtr(-1),new IntPtr(cellrect.Height-6));
                }
                else
                {
                    mActiveEditor.Editor.Control.Height = cellrect.Height;
                }

                // Special case:  For CheckBoxes, Toggle the value of the checkbox rather
                // than give the user a checkbox to edit
                if (mActiveEditor.Editor is DALLEDEX.T4Grid.UserEdit.Editors.CheckBoxEditor)
                {
                    if (mFocusedRow.RowData[mFocusedColumn.DataIndex] is bool)
                    {
                        bool val = (bool) mFocusedRow.RowData[mFocusedColumn.DataIndex];
                        bool newval = !val;
                        ToggleSelectedBoolValues(GetCheckboxToggleRows(), newval, mFocusedColumn);
                        mActiveEditor.Editor.SetEditorValue(newval);
                    }
                    else if (mFocusedRow.RowData[mFocusedColumn.DataIndex] is CheckState)
                    {
                        CheckState val = (CheckState) mFocusedRow.RowData[mFocusedColumn.DataIndex];
                        CheckState newval = val == CheckState.Checked
                                                ? CheckState.Unchecked
                                                : CheckState.Checked;
                        ToggleSelectedCheckStateValues(GetCheckboxToggleRows(), newval, mFocusedColumn);
                        mActiveEditor.Editor.SetEditorValue(newval);
                    }
                }
                else if (mFocusedRow.RowData.FieldCount > mFocusedColumn.DataIndex)
                {
                    mActiveEditor.Editor.SetEditorValue(mFocusedRow.RowData[mFocusedColumn.DataIndex]);
                }
                else
                {
                    Tracing.ErrorTrace("T4Grid::BegindEditCell(), Error: Row data array does not contain data index.");
                }

                if (mActiveEditor.Editor is UserEdit.IGridEditorEvents)
                {
                    ((UserEdit.IGridEditorEvents)mActiveEditor.Editor).EditorValueChanged +=new EventHandler(IGridEditorEvents_EditorValueChagned);
                    ((UserEdit.IGridEditorEvents)mActiveEditor.Editor).CommitEditor += new EventHandler(IGridEditorEvents_CommitEditor);
                    ((UserEdit.IGridEditorEvents)mActiveEditor.Editor).CancelEditor += new EventHandler(IGridEditorEvents_CancelEditor);
                }

                // allow grid to fine-tune the editor's appearance. 
                // General last, specific second
                if (GlobalCustomizeGridEditor != null)
                {
                    // PROGERROR: exceptions here cause serious corruption.
                    try { GlobalCustomizeGridEditor(this, new CustomizeGridEditorEventArgs(this.mActiveEditor.Editor)); }
                    catch(Exception e)
                    {
                        Tracing.ErrorTrace("T4Grid.BeginEditCell(), Event T4Grid.GlobalCustomizeGridEditor raised an unhandled exception: {0}",e);
                    }
                }
                if (CustomizeGridEditor != null)
                {
                    // PROGERROR: exceptions here cause serious corruption.
                    try { CustomizeGridEditor(this, new CustomizeGridEditorEventArgs(this.mActiveEditor.Editor)); }
                    catch(Exception e)
                    {
                        Tracing.ErrorTrace("T4Grid.BeginEditCell(), Event CustomizeGridEditor raised an unhandled exception: {0}",e);
                    }
                }

                // Only show the editor if it is not a CheckBoxEditor
                if (!(mActiveEditor.Editor is UserEdit.Editors.CheckBoxEditor))
                {
                    // Make the editor's font a bit smaller than the cell  //2785
                    Style style = GetCellRenderingStyle(mFocusedRow, mFocusedColumn);
                    if (style != null)
                    {
                        Font cellfont = mActiveEditor.Editor.Control.Font;
                        // set value defaults to those of current font
                        FontStyle fontstyle = cellfont.Style;
                        float fontsize = cellfont.Size;
                        if ((style.StyleFlags & StyleFlags.FontSize) == StyleFlags.FontSize)
                        {
                            fontsize = Math.Max(6.0f, (style.FontSize - 1.0f));
                        }
                        if ((style.StyleFlags & StyleFlags.FontStyle) == StyleFlags.FontStyle)
                        {
                            fontstyle = style.FontStyle;
                        }
                        mActiveEditor.Editor.Control.Font = new Font(mActiveEditor.Editor.Control.Font.FontFamily, fontsize, fontstyle);

                    }

                    mActiveEditor.Editor.Control.Show();
                    mActiveEditor.Editor.Control.Focus();
                }

                if (mAutoOpenComboEditors && mActiveEditor.Editor.Control is ComboBox)
                {
                    ((ComboBox)mActiveEditor.Editor.Control).DroppedDown = true;
                }

                if (mAutoOpenComboEditors && mActiveEditor.Editor is DALLEDEX.T4Grid.UserEdit.IPopupEditor)
                {
                    ((DALLEDEX.T4Grid.UserEdit.IPopupEditor)mActiveEditor.Editor).OpenPopup();
                }

                mActiveEditor.Editor.Control.LostFocus +=new EventHandler(ActiveEditControl_LostFocus);
            }
        }
        private void IGridEditorEvents_EditorValueChagned(object sender, EventArgs e)
        {
            UserEdit.IGridEditor editor = sender as UserEdit.IGridEditor;
            if (editor is UserEdit.Editors.CheckBoxEditor)
            {
                UserEdit.Editors.CheckBoxEditor checkbox = (UserEdit.Editors.CheckBoxEditor)editor;
                if (checkbox.UsesCheckState)
                {
                    ToggleSelectedCheckStateValues(GetCheckboxToggleRows(), checkbox.CheckState, mFocusedColumn);
                }
                else
                {
                    ToggleSelectedBoolValues(GetCheckboxToggleRows(), checkbox.Checked, mFocusedColumn);
                }
            }
            else if (editor != null)
            {
                try
                {
                    object currentvalue = mFocusedRow.RowData[mFocusedColumn.DataIndex];
                    object newvalue = editor.GetEditorValue();
                    OnEditValueChanged(new GridEditorEventArgs(this, new GridRow(this,mFocusedRow), mFocusedColumn, currentvalue, newvalue));
                }
                catch(Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid::IGridEditorEvents_EditorValueChagned(), Error retrieving edit values. {0}",ex);
                    Tracing.ErrorTrace("   FocusedRow: {0}, FocusedCol: {1}", mFocusedRow, mFocusedColumn);
                }

            }
        }
        private void IGridEditorEvents_CommitEditor(object sender, EventArgs e)
        {
            EndEditCell(false);
        }
        private void IGridEditorEvents_CancelEditor(object sender, EventArgs e)
        {
            EndEditCell(true);
        }

        private void ActiveEditControl_LostFocus(object sender, EventArgs e)
        {
            EndEditCell(false);
        }
        private void EndEditCell(bool cancel)
        {
            if (mActiveEditor != null && mFocusedColumn != null && mFocusedRow != null)
            {
                UserEdit.IGridEditor editor = mActiveEditor.Editor;
                mActiveEditor = null;

                object newvalue = editor.GetEditorValue();
                editor.Control.LostFocus -= new EventHandler(ActiveEditControl_LostFocus);

                mEditorHelper.DeregisterEditor();

                if (editor is UserEdit.IPopupEditor)
                {
                    ((UserEdit.IPopupEditor)editor).ShowPopup -= new DALLEDEX.T4Grid.UserEdit.PopupEventHandler(IPopupEditor_ShowPopup);
                    ((UserEdit.IPopupEditor)editor).PopupClosed -= new EventHandler(IPopupEditor_ClosePopup);
                    ((UserEdit.IPopupEditor)editor).ClosePopup();
                }

                if (editor is UserEdit.IGridEditorEvents)
                {
                    ((UserEdit.IGridEditorEvents)editor).EditorValueChanged -= new EventHandler(IGridEditorEvents_EditorValueChagned);
                    ((UserEdit.IGridEditorEvents)editor).CommitEditor -= new EventHandler(IGridEditorEvents_CommitEditor);
                    ((UserEdit.IGridEditorEvents)editor).CancelEditor -= new EventHandler(IGridEditorEvents_CancelEditor);
                }

                if (!(editor is UserEdit.Editors.CheckBoxEditor)
                 && !cancel)
                {
                    try
                    {
                        object currentvalue = mFocusedRow.RowData[mFocusedColumn.DataIndex];

                        // Try to convert valid datatypes
                        if (currentvalue != null && newvalue != null && currentvalue.GetType() != newvalue.GetType())
                        {
                            try
                            {
                                newvalue = Convert.ChangeType(newvalue, currentvalue.GetType());
                            }
                            catch(Exception)
                            {
                                Tracing.InfoTrace("EndEditCell(), Error: Unable to convert new edit value to base type. New: {0}, Base: {1}",
                                    newvalue.GetType().Name,currentvalue.GetType().Name);
                            }
                        }

                        if (currentvalue != null && (newvalue == null || newvalue.GetType() != currentvalue.GetType()))
                        {
                            if (newvalue != null)
                                Tracing.ErrorTrace("EndEditCell(), Error: Unable to save edit value becuase types do not match. New: {0}, Base: {1}",
                                    newvalue.GetType().Name,currentvalue.GetType().Name);
                            else
                                Tracing.ErrorTrace("EndEditCell(), Error: Unable to save edit value becuase types do not match. New: {0}, Base: {1}",
                                    "<null>",currentvalue.GetType().Name);
                            // abort edit-end assignment on type mismatch.
                            // bug fix(7.50)  line 1124 bug fix.  Big editor displays on
                            // wider cells after grid changes tabs and focus still remains in grid.
                            editor.Control.Hide();
                            editor = null;
                            return;
                        }

                        mDataMgr.UpdateRow(mFocusedRow, new int[] { mFocusedColumn.DataIndex }, new object[] { newvalue }, false);

                        if (EditValueCommitted != null)
                        {
                            GridEditorEventArgs evtargs = new GridEditorEventArgs(this, new GridRow(this,mFocusedRow), mFocusedColumn, currentvalue, newvalue);
                            //PROGERROR: without invoke here, it causes some grid nasties, also avoids triggering event out of order at timer.
                            BeginInvoke(EditValueCommitted, new object[] { this, evtargs });
                        }
                    }
                    catch(Exception e)
                    {
                        Tracing.ErrorTrace("EndEditCell(), Error: {0}",e);
                    }
                }

                editor.Control.Hide();
            }
        }
        internal bool ContainsEditor(UserEdit.IGridEditor editor)
        {
            return mEditors.Contains(editor);
        }
        #endregion
        private void LayoutColumns()
        {
            LayoutColumns(null);
        }
        private void LayoutColumns(GridColumn ignorecol)
        {
            if (mLeftFrozenColumns.Count > 0
             || mRightFrozenColumns.Count > 0) return; // no stretch support in frozen columns.

            List<GridColumn> stretchcols = new List<GridColumn>();
            int usedWidth = 0;
            float totalstretch = 0;
            foreach (GridColumn col in mColumns)
            {
                if (!col.Visible) continue;
                if (col.Stretch > 0
                 && (ignorecol == null || col != ignorecol))
                {
                    stretchcols.Add(col);
                    totalstretch += col.Stretch;
                }
                else
                {
                    usedWidth += col.Width;                
                }
            }

            if (stretchcols.Count > 0)
            {
                Rectangle scrollablerect = GetScrollableRect();

                int remaining = scrollablerect.Width - usedWidth;
                List<GridColumn> columns = new List<GridColumn>(stretchcols);
                foreach (GridColumn col in stretchcols)
                {
                    int newwidth = (int)Math.Floor(col.Stretch / totalstretch * remaining);
                    col.SetLayoutWidth(newwidth);
                    usedWidth += col.Width;
                    if (col.Width < newwidth
                        && col.Width == col.MaxWidth)
                    {
                        columns.Remove(col);
                    }
                }
                for (int i = 0; i < mColumns.Count; ++i)
                {
                    remaining = scrollablerect.Width - usedWidth;
                    if (remaining > 0 && columns.Count > 0)
                    {
                        int incr = remaining / columns.Count;
                        if (incr > 0)
                        {
                            foreach (GridColumn col in columns)
                            {
                                int previouswidth = col.Width;
                                col.SetLayoutWidth(col.Width + incr);
                                usedWidth += (col.Width - previouswidth);
                            }
                        }
                        else
                        {
                            columns[columns.Count-1].SetLayoutWidth(columns[columns.Count-1].Width
                                                                   + (scrollablerect.Width - usedWidth));
                            columns.RemoveAt(columns.Count-1);
                        }
                    }
                }
            }
        }
        private void SetFocusMode(FocusMode fmode)
        {
            mFocusMode = fmode;
            DoRefresh(false);
        }
        private void SetFocus(GridData.IDataRow row, GridColumn col)
        {
            // make sure we repaint certain rows even they were not intra invalidated through our special intravalidate calll.
            bool fullrepaint = false;
            if (mFocusedRow != null
             && mRowBuffers.Contains(mFocusedRow))
            {
                mRowBuffers.Remove(mFocusedRow);
                fullrepaint = true;
            }

            // if the focus is being set on a group cell.
            // make sure it is a merged cell group that we are pointing at.
            if (row != null
                && ((mGroupMode == GroupMode.MergeGrouping
                   || mGroupMode == GroupMode.SortedMergeGrouping)
                  && (col != null && col.IsGrouped)))
            {
                row = mDataMgr.GetRowStartingDisplayGroup(row, col.MergeLevel);
            }

            // focus mode on, we must set the focus accordingly.
            if (mFocusMode != FocusMode.FocusNone)
            {
                // when focusing a cell we must repaint the new focused cell as well
                // to show the focus style changes.
                fullrepaint = true;
                if (row != null
                 && mRowBuffers.Contains(row))
                {
                    mRowBuffers.Remove(row);
                }

                EndEditCell(false);

                // we do not want to replace a single focused cell with a focused row.
                // the focus mode sets the rules of focus here.
                mFocusedRow = row;
                mFocusedColumn = col;

                if (col!=null && col.Grid!=null
                 &&  mEditMode == EditMode.EditOnFocus
                 &&  col.Editable)
                {
                    BeginEditCell();
                }
            }
            if (fullrepaint)
            {
                DoRefresh(true);
            }
        }
        private void MoveToNextRow()
        {
            GridData.IDataRow nextrow = null;
            if (mFocusedRow == null)
            {
                nextrow = mDataMgr.GetFirstDisplayRow();
            }
            else if (mWrapRowFocus
                  && mFocusedRow == mDataMgr.GetLastDisplayRow())
            {
                nextrow = mDataMgr.GetFirstDisplayRow();
                if (GetVerticallScrollable())
                {
                    ScrollVerticalTo(0);
                }
            }
            else if ((mGroupMode == GroupMode.MergeGrouping
                   || mGroupMode == GroupMode.SortedMergeGrouping)
                  && (mFocusedColumn != null
                   && mFocusedColumn.IsGrouped))
            {
                GridData.IDataRow startrow = mDataMgr.GetRowStartingDisplayGroup(mFocusedRow,mFocusedColumn.MergeLevel);
                GridData.IDataRow next = startrow;
                nextrow = mFocusedRow;
                while (next == startrow)
                {
                    nextrow = mDataMgr.GetNextDisplayRow(nextrow);
                    next = mDataMgr.GetRowStartingDisplayGroup(nextrow, mFocusedColumn.MergeLevel);
                }
                if (nextrow == null && mWrapRowFocus)
                {
                    nextrow = mDataMgr.GetFirstDisplayRow();
                }
            }
            else 
            {
                nextrow = mDataMgr.GetNextDisplayRow(mFocusedRow);
            }

            if (nextrow == null) return;

            BeginUpdate();
            try
            {
                SelectRow(nextrow, mFocusedColumn, false);
                int rowPosition = mDataMgr.GetHeightToRow(nextrow);

                Rectangle scrollablerect = GetScrollableRect();
                int newScrollPosition = (rowPosition + nextrow.GroupedHeight) - scrollablerect.Height;

                if (GetVerticallScrollable()
                 && (rowPosition + nextrow.GroupedHeight) > (VerticalScrollPosition + scrollablerect.Height))
                {
                    ScrollVerticalTo(newScrollPosition);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("T4Grid.MoveToNextRow(), Error: {0}",e);
            }
            finally
            {
                EndUpdate();
            }
        }
        private void MoveToNextPage()
        {
            GridData.IDataRow nextrow = null;
            Rectangle scrollablerect = GetScrollableRect();
            int searchposition = VerticalScrollPosition;

            GridData.IDataRow[] rows = mDataMgr.GetDisplayRows(ref searchposition, scrollablerect.Height);
            if (mFocusedRow == null
             || rows.Length > 0 && mFocusedRow != rows[rows.Length-1])
            {
                if (rows.Length > 0)
                {
                    nextrow = rows[rows.Length-1];
                }
            }
            else if (mWrapRowFocus && mFocusedRow == mDataMgr.GetLastDisplayRow())
            {
                nextrow = mDataMgr.GetFirstDisplayRow();
            }
            else
            {
                searchposition = VerticalScrollPosition + scrollablerect.Height;
                rows = mDataMgr.GetDisplayRows(ref searchposition, scrollablerect.Height);
                if (rows.Length > 0)
                {
                    nextrow = rows[rows.Length-1];
                }
            }

            if (nextrow == null) nextrow = mDataMgr.GetLastDisplayRow();

            if (nextrow == null) return;

            BeginUpdate();
            try
            {
                SelectRow(nextrow, mFocusedColumn, false);
                if (GetVerticallScrollable())
                {
                    int newScrollPosition = mDataMgr.GetHeightToRow(nextrow)
                                          + nextrow.GroupedHeight
                                          - scrollablerect.Height;
                    ScrollVerticalTo(newScrollPosition);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("T4Grid.MoveToNextPage(), Error: {0}",e);
            }
            finally
            {
                EndUpdate();
            }
        }
        private void MoveToPreviousRow()
        {
            GridData.IDataRow prevrow = null;
            if (mFocusedRow == null)
            {
                prevrow = mDataMgr.GetFirstDisplayRow();
            }
            else if (mWrapRowFocus
                  && mFocusedRow == mDataMgr.GetFirstDisplayRow())
            {
                prevrow = mDataMgr.GetLastDisplayRow();
                if (GetVerticallScrollable())
                {
                    ScrollVerticalTo(mDataMgr.GetHeightToRow(prevrow));
                }

                if ((mGroupMode == GroupMode.MergeGrouping
                  || mGroupMode == GroupMode.SortedMergeGrouping)
                 && mFocusedColumn != null
                 && mFocusedColumn.IsGrouped)
                {
                    prevrow = mDataMgr.GetRowStartingDisplayGroup(prevrow, mFocusedColumn.MergeLevel);
                }

            }
            else if ((mGroupMode == GroupMode.MergeGrouping
                   || mGroupMode == GroupMode.SortedMergeGrouping)
                  && (mFocusedColumn != null
                   && mFocusedColumn.IsGrouped))
            {
                GridData.IDataRow startrow = mDataMgr.GetRowStartingDisplayGroup(mFocusedRow, mFocusedColumn.MergeLevel);
                prevrow = mDataMgr.GetPreviousDisplayRow(mFocusedRow);
                prevrow = mDataMgr.GetRowStartingDisplayGroup(prevrow, mFocusedColumn.MergeLevel);
            }
            else 
            {
                prevrow = mDataMgr.GetPreviousDisplayRow(mFocusedRow);
            }

            if (prevrow == null) return;

            BeginUpdate();
            try
            {
                SelectRow(prevrow, mFocusedColumn, false);

                int newposition = mDataMgr.GetHeightToRow(prevrow);
                if (GetVerticallScrollable() && newposition < VerticalScrollPosition)
                {
                    ScrollVerticalTo(newposition);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("T4Grid.MoveToPreviousRow(), Error: {0}",e);
            }
            finally
            {
                EndUpdate();
            }
        }
        private void MoveToPreviousPage()
        {
            GridData.IDataRow prevrow = null;
            Rectangle scrollablerect = GetScrollableRect();
            int searchposition = VerticalScrollPosition;
            GridData.IDataRow[] rows = mDataMgr.GetDisplayRows(ref searchposition, scrollablerect.Height);
            if (mFocusedRow == null
             || rows.Length > 0 && mFocusedRow != rows[0])
            {
                if (rows.Length > 0)
                {
                    prevrow = rows[0];
                }
            }
            else if (mWrapRowFocus && mFocusedRow == mDataMgr.GetFirstDisplayRow())
            {
                prevrow = mDataMgr.GetLastDisplayRow();
            }
            else
            {
                searchposition = Math.Max(0, VerticalScrollPosition - scrollablerect.Height);
                rows = mDataMgr.GetDisplayRows(ref searchposition, scrollablerect.Height);
                if (rows.Length > 0)
                {
                    prevrow = rows[0];
                }
            }

            if (prevrow == null) prevrow = mDataMgr.GetFirstDisplayRow();

            if (prevrow == null) return;

            BeginUpdate();
            try
            {
                SelectRow(prevrow, mFocusedColumn, false);

                if (GetVerticallScrollable())
                {
                    int newScrollPosition = mDataMgr.GetHeightToRow(prevrow);
                    ScrollVerticalTo(newScrollPosition);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("T4Grid.MoveToPreviousPage(), Error: {0}",e);
            }
            finally
            {
                EndUpdate();
            }
        }
        private void MoveToNextColumn()
        {
            GridColumn nextcol = null;
            BeginUpdate();
            try
            {
                if (mFocusedRow == null) MoveToNextRow();

                GridColumn[] columns = GetLogicalDisplayColumns();
                if (columns.Length == 0) return; // no columns available to focus

                int position = 0;

                if (mFocusedColumn == null)
                {
                    nextcol = columns[0];
                }
                else
                {
                    for (int i = 0; i < columns.Length; i++)
                    {
                        position += (columns[i].FixedLocation == ColumnFixedLocation.None) ? columns[i].Width : 0;
                        if (mFocusedColumn == columns[i])
                        {
                            if (i + 1 < columns.Length)
                            {
                                nextcol = columns[i + 1];
                                break;
                            }
                            else if (mWrapColumnFocus 
                                  && (mFocusedRow != mDataMgr.GetLastDisplayRow()
                                   || mWrapRowFocus))
                            {
                                MoveToNextRow();
                                nextcol = columns[0];
                                ScrollHorizontalTo(0);
                                position = 0;
                                break;
                            }
                        }
                    }
                }

                if (nextcol == null) return;

                SelectRow(mFocusedRow, nextcol, false);

                Rectangle rawscrollablerect = GetScrollableRect();
                if (position + nextcol.Width > HorizontalScrollPosition + rawscrollablerect.Width)
                {
                    ScrollHorizontalTo(position + nextcol.Width - rawscrollablerect.Width);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("T4Grid.MoveToNextColumn(), Error: {0}",e);
            }
            finally
            {
                EndUpdate();
            }
        }
        private void MoveToPreviousColumn()
        {
            GridColumn prevcol = null;
            BeginUpdate();
            try
            {
                if (mFocusedRow == null) MoveToNextRow();

                GridColumn[] columns = GetLogicalDisplayColumns();
                if (columns.Length == 0) return; // no columns available to focus

                int position = 0;
                bool newpagereset = false;

                if (mFocusedColumn == null)
                {
                    prevcol = columns[0];
                }
                else
                {
                    for (int i = 0; i < columns.Length; i++)
                    {
                        if (mFocusedColumn == columns[i])
                        {
                            if (i>0)
                            {
                                prevcol = columns[i-1];
                                break;
                            }
                            else if (mWrapColumnFocus)
                            {
                                if (mFocusedRow != mDataMgr.GetFirstDisplayRow() || mWrapRowFocus)
                                {
                                    MoveToPreviousRow();
                                    prevcol = columns[columns.Length-1];
                                    newpagereset = true;
                                }
                            }
                        }
                        position += (columns[i].FixedLocation == ColumnFixedLocation.None) ? columns[i].Width : 0;
                    }
                }

                if (prevcol == null) return;

                SelectRow(mFocusedRow, prevcol, false);

                Rectangle rawscrollablerect = GetScrollableRect();
                if (position - prevcol.Width < HorizontalScrollPosition
                 || newpagereset)
                {
                    ScrollHorizontalTo(position - prevcol.Width);
                }
            }
            catch(Exception e)
            {
                Tracing.ErrorTrace("T4Grid.MoveToPreviousColumn(), Error: {0}",e);
            }
            finally
            {
                EndUpdate();
            }
        }
        private GridColumn[] GetLogicalDisplayColumns()
        {
            ArrayList logcolumns = new ArrayList();
            foreach (GridColumn col in mLeftFrozenColumns)
            {
                if (!col.Visible) continue;
                if (col.Width <= 0) continue;
                logcolumns.Add(col);
            }
            foreach (GridColumn col in mColumns)
            {
                if (!col.Visible) continue;
                if (col.FixedLocation != ColumnFixedLocation.None) continue;
                if (col.Width <= 0) continue;
                logcolumns.Add(col);
            }
            foreach (GridColumn col in mRightFrozenColumns)
            {
                if (!col.Visible) continue;
                if (col.Width <= 0) continue;
                logcolumns.Add(col);
            }
            return (GridColumn[])logcolumns.ToArray(typeof(GridColumn));
        }
        private void TraceDebugInfo()
        {
            Tracing.InfoTrace("-------------- BEGIN GRID DIAGNOSTICS ---------------"); 
            TraceDiagnostics();
            Tracing.InfoTrace("--------------  END GRID DIAGNOSTICS  ---------------");
        }
        private void TraceDiagnostics()
        {
            Tracing.InfoTrace("T4Grid.TraceDiagnostics()");
            Tracing.InfoTrace("    {0,25} : {1}", "Row Count", this.RowCount);
            Tracing.InfoTrace("    {0,25} : {1}", "Visible Row Count", this.DisplayRowCount);
            Tracing.InfoTrace("    {0,25} : {1}", "Grouping Mode", this.GroupMode);
            if (this.GroupMode != GroupMode.NoGrouping)
            {
                Tracing.InfoTrace("    {0,25} : {1}", "Group Levels", mDataMgr.Grouping.Levels);
                Tracing.InfoTrace("    {0,25} : {1}", "Group Count", mDataMgr.Grouping.GroupCount);
                Tracing.InfoTrace("    {0,25} : {1}", "Group Columns", "");
                foreach (GridColumn col in mDataMgr.GroupedColumns)
                {
                    Tracing.InfoTrace("             {0,25} ({1})", col.Name, col.SortDirection);
                }
            }
            Tracing.InfoTrace("    {0,25} : {1}", "Event Connections", "");
            Tracing.InfoTrace("             {0,25} : {1}", "* CustomFilterRow" , CustomFilterRow != null);
            Tracing.InfoTrace("             {0,25} : {1}", "* CustomSortRows"  , CustomSortRows != null);
            Tracing.InfoTrace("             {0,25} : {1}", "* CustomRowStyle"  , CustomRowStyle != null);
            Tracing.InfoTrace("             {0,25} : {1}", "* CustomGroupRowStyle", CustomGroupRowStyle != null);
            Tracing.InfoTrace("             {0,25} : {1}", "* CustomCellStyle", CustomCellStyle != null);
            Tracing.InfoTrace("             {0,25} : {1}", "* CustomDrawGridCell", CustomDrawGridCell != null);
        }

        #endregion
        #region Properties =====================================================================================
        private int ColHeaderDisplayHeight
        {
            get
            {
                if (!mColumnHeaderVisible) return 0;
                return mColumnHeaderHeight;
            }
        }
        #endregion
        #region Public Methods =================================================================================
        public Rectangle GetScrollableRect()
        {
            int leftAreaWidth = GetLeftFrozenColumnTotalWidth();
            leftAreaWidth += mRowHeaderVisible ? mRowHeaderWidth : 0;
            
            Rectangle rightFrozenColRect = GetRightFrozenColumnRect();
            

            int x = ClientRectangle.X + leftAreaWidth;
            int y = ClientRectangle.Y + ColHeaderDisplayHeight;
            int width = ClientRectangle.Width - leftAreaWidth - rightFrozenColRect.Width - GetRowIndent();
            int height = ClientRectangle.Height - ColHeaderDisplayHeight;
            return new Rectangle(x,y,width,height);
        }
        #endregion
    }
}
