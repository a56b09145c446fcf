' Runs the quote board's tab strip and sets the localized text of its menus, order bar and
' toolbar. Tabs are ToolStripBetterButton items in tsTabs, each added just before the strip's last
' item, and a tab's Tag may hold a TabState. Checking a tab unchecks the others, clears the row
' filter and restores that tab's grouping and column sorts on pgMarkets. Adding or renaming a tab
' goes through a temporary ToolStripTextBox whose name ends in ":tabedit". Enter or losing focus
' commits that edit, and Escape cancels it. UpdateToolDisplay keeps every header item at one
' shared height.
Option Strict Off
Option Explicit On

Imports DALLEDEX.T4Grid
Imports System.Collections.Generic
Imports T4.Drawing
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports DALLEDEX.APIPlus
Imports System.Windows.Forms.Control
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Interventions

Imports DALLEDEX.T4Grid.WorkingOrderProviders
Imports T4.T4Plugin
Imports T4.T4Plugin.Queries

Namespace QuoteBoard
    Partial Public Class QuoteBoardGrid
        Inherits ctlCoreBase
        Implements DALLEDEX.T4Grid.Configuration.IConfigHost
        Implements DALLEDEX.APIPlus.ISettings

        ''' <summary>
        ''' Looks up each caption and tooltip in ResourceManager, keyed by this control's type.
        ''' Pluralized and Suffix ask for a formatted variant of the same key.
        ''' </summary>
        Protected Sub InitializeScreenText()
            Me.mnuCreateGroup.Text = ResourceManager.GetResourceString(Me.GetType(), "Create Group(s)")
            Me.mnuGroupThisRow.Text = ResourceManager.GetResourceString(Me.GetType(), "For This Row")
            Me.mnuGroupExchange.Text = ResourceManager.GetResourceString(Me.GetType(), "By Exchange")
            Me.mnuGroupContract.Text = ResourceManager.GetResourceString(Me.GetType(), "By Contract")
            Me.mnuGroupExpiry.Text = ResourceManager.GetResourceString(Me.GetType(), "By Expiry")
            Me.mnuRenameGroup.Text = ResourceManager.GetResourceString(Me.GetType(), "Edit Group", ResourceStringFormatType.Pluralized)
            Me.mnuRemoveGroups.Text = ResourceManager.GetResourceString(Me.GetType(), "Clear Groups")
            Me.mnuTradeMarket.Text = ResourceManager.GetResourceString(Me.GetType(), "Trade Contract")
            Me.mnuChart.Text = ResourceManager.GetResourceString(Me.GetType(), "Chart")
            Me.mnuMarketHistory.Text = ResourceManager.GetResourceString(Me.GetType(), "Market History")
            Me.mnuOptionBoard.Text = ResourceManager.GetResourceString(Me.GetType(), "Option Strategy Board")
            Me.mnuOptionBoard2.Text = ResourceManager.GetResourceString(Me.GetType(), "Option Board")
            Me.mnuAdd.Text = ResourceManager.GetResourceString(Me.GetType(), "Add Next")
            Me.mnuRemove.Text = ResourceManager.GetResourceString(Me.GetType(), "Remove")
            Me.mnuCopyDDERTDLink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE Link")
            Me.mnuCopyMarketDepthRTDLink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy Market Depth DDE Link")
            Me.bbSubmit.Text = ResourceManager.GetResourceString(Me.GetType(), "Submit")
            Me.bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
            Me.bbTicket.Text = ResourceManager.GetResourceString(Me.GetType(), "TKT")
            Me.lblAccount.Text = ResourceManager.GetResourceString(Me.GetType(), "Acct", ResourceStringFormatType.Suffix)
            Me.lblLimit.Text = ResourceManager.GetResourceString(Me.GetType(), "Limit", ResourceStringFormatType.Suffix)
            Me.lblVol.Text = ResourceManager.GetResourceString(Me.GetType(), "Vol", ResourceStringFormatType.Suffix)
            Me.tsbDDERTD.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE links to the clipboard")
            ' AutoToolTip copies the global ShowTooltips value at the moment of this call. A later
            ' change to that setting has no effect until this method runs again.
            Me.tsbDDERTD.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            Me.tsmfMarketFilter.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Strategy Picker")
            Me.tsmfMarketFilter.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            Me.tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties")
            Me.tsbProperties.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            Me.tsbNew.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Add A Contract To The Existing Quote Window")
            Me.tsbNew.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            Me.tsbComparisonChart.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Toggle Market Comparison Chart")
            Me.tsbComparisonChart.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            Me.tscbLock.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Lock The Current Layout Of The Quote Window")
            Me.tscbLock.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            Me.ttTips.SetToolTip(Me.bbSubmit, ResourceManager.GetResourceString(Me.GetType(), "Submit Order"))
            Me.ttTips.SetToolTip(Me.bbCancel, ResourceManager.GetResourceString(Me.GetType(), "Hide The Keyboard Order Entry Bar"))
            Me.ttTips.SetToolTip(Me.bbTicket, ResourceManager.GetResourceString(Me.GetType(), "Open Order Ticket"))
            Me.ttTips.SetToolTip(Me.cboAccount, ResourceManager.GetResourceString(Me.GetType(), "Account"))
            Me.ttTips.SetToolTip(Me.cboAccount, ResourceManager.GetResourceString(Me.GetType(), "Account"))
            Me.ttTips.SetToolTip(Me.bcbGTC, ResourceManager.GetResourceString(Me.GetType(), "Submit Order As Good Til Canceled"))
            Me.ttTips.SetToolTip(Me.bcbQueued, ResourceManager.GetResourceString(Me.GetType(), "Submit Order As Queued"))
        End Sub

        ''' <summary>
        ''' Exceptions are traced and not rethrown, so the caller keeps running if the grid fails
        ''' while clearing.
        ''' </summary>
        Public Sub ClearSelection()
            Try
                If Not Me.pgMarkets Is Nothing Then
                    Me.pgMarkets.ClearSelection()
                    Me.pgMarkets.ClearFocus()
                    Me.pgMarkets.Refresh()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' One handler is shared by every tab button. BeginUpdate here and EndUpdate in Finally
        ''' mean the grid redraws once after the switch, even when a step throws.
        ''' </summary>
        Private Sub OnCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
            pgMarkets.BeginUpdate()
            Try
                Dim clickButton = CType(sender, APIPlus.ToolStripBetterButton)

                ' Finds the tab that was checked before this click and saves its grid state with
                ' UpdateTabState, while that state is still on screen. Only the first checked tab
                ' found is saved.
                For Each item As ToolStripItem In tsTabs.Items
                    Dim newButon = TryCast(item, APIPlus.ToolStripBetterButton)
                    If newButon IsNot Nothing AndAlso newButon IsNot clickButton Then
                        If newButon.Checked Then
                            UpdateTabState(newButon)
                            Exit For
                        End If
                    End If
                Next

                ' Runs the switch only when the clicked tab has just become checked and
                ' mblnIgnoreChecked is not set. Any rename still in progress is committed first,
                ' so its text box is gone before the tabs are reset.
                If Not mblnIgnoreChecked AndAlso clickButton.Checked Then
                    EditTabFinished()
                    For Each item As ToolStripItem In tsTabs.Items
                        If TypeOf item Is APIPlus.ToolStripBetterButton Then
                            Dim newButon = CType(item, APIPlus.ToolStripBetterButton)
                            If newButon IsNot clickButton Then
                                If newButon.Checked Then
                                    ' The handler is detached around the assignment, so unchecking
                                    ' a sibling does not call this method again for that sibling.
                                    RemoveHandler newButon.CheckedChanged, AddressOf OnCheckedChanged
                                    newButon.Checked = False
                                    AddHandler newButon.CheckedChanged, AddressOf OnCheckedChanged
                                End If
                            End If
                        End If
                    Next
                    ' The previous tab's row filter is dropped before the new tab's grouping and
                    ' sorts are applied.
                    pgMarkets.SetRowFilter(Nothing)
                    Dim state = TryCast(clickButton.Tag, TabState)
                    If state IsNot Nothing Then
                        If state.IsGrouped Then
                            If state.GroupDefintions IsNot Nothing Then
                                ' The TabState's dictionary object itself is assigned, so later
                                ' edits to moGroupDefinitions also change the saved state.
                                moGroupDefinitions = state.GroupDefintions
                            Else
                                moGroupDefinitions = New Dictionary(Of Integer, RowGroup)
                            End If
                            ' Grouping is keyed on the GroupIndex column. Each resulting group
                            ' then gets its collapsed or expanded state restored.
                            pgMarkets.Columns(MColDataIndex.GroupIndex.ToString).IsGrouped = True
                            For Each item In pgMarkets.Groups
                                Dim row = item.GroupRow
                                Dim groupdef As RowGroup = Nothing
                                ' The value in cell 42 of the group row is the lookup key. A group
                                ' with no stored definition opens expanded.
                                If moGroupDefinitions.TryGetValue(row(42), groupdef) Then
                                    item.GroupState = IIf(groupdef.Collapsed, GroupState.Collapsed, GroupState.Expanded)
                                Else
                                    item.GroupState = GroupState.Expanded
                                End If

                            Next
                        Else
                            pgMarkets.ClearGrouping()
                            moGroupDefinitions = New Dictionary(Of Integer, RowGroup)
                        End If
                        ' Saved sorts are applied in list order. The third argument is False only
                        ' for entry 0, so the first sort is treated apart from the later ones. A
                        ' column no longer in the grid is skipped.
                        If Not state.ColumSorts Is Nothing AndAlso state.ColumSorts.Count > 0 Then
                            For intIndex As Integer = 0 To state.ColumSorts.Count - 1
                                Dim col = pgMarkets.Columns(state.ColumSorts(intIndex).ColumnName)
                                If Not col Is Nothing Then
                                    pgMarkets.SortColumn(col, state.ColumSorts(intIndex).SortDirection, intIndex <> 0)
                                End If
                            Next
                        End If
                    Else
                        ' A tab with no TabState in its Tag shows the rows ungrouped and starts
                        ' with empty group definitions.
                        pgMarkets.ClearGrouping()
                        moGroupDefinitions = New Dictionary(Of Integer, RowGroup)
                    End If
                Else
                    ' Reached when a click unchecks a tab. CheckOnClick would leave the current
                    ' tab unchecked, so a selected tab is re-checked, with the handler detached,
                    ' and the strip always keeps a checked tab.
                    If clickButton.Selected And Not clickButton.Checked Then
                        RemoveHandler clickButton.CheckedChanged, AddressOf OnCheckedChanged
                        clickButton.Checked = True
                        AddHandler clickButton.CheckedChanged, AddressOf OnCheckedChanged
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                pgMarkets.EndUpdate()
            End Try
        End Sub
        ''' <summary>
        ''' Cancels a rename or add. Every text box is removed, and every other item, including the
        ''' tab hidden during a rename, is shown again.
        ''' </summary>
        Private Sub EditTabCanceled()
            Dim toRemove As New ArrayList
            For Each item As ToolStripItem In tsTabs.Items
                If TypeOf item Is ToolStripTextBox Then
                    toRemove.Add(item)
                Else
                    item.Visible = True
                End If
            Next
            ' Items are removed from a separate list, because removing them while enumerating
            ' tsTabs.Items would change the collection mid-loop.
            For Each item As ToolStripTextBox In toRemove
                RemoveToolStripItem(item)
            Next
            ' Turns the add button back on, since a rename or add turned it off.
            EnableDisableAdd()
        End Sub
        ''' <summary>
        ''' The count covers every strip item, not only tabs. For example, the add button plus seven
        ''' tabs gives 8 items, so adding stays enabled; an eighth tab makes 9 and disables it.
        ''' </summary>
        Private Sub EnableDisableAdd()
            If tsTabs.Items.Count <= 8 Then
                Me.tsbAddTab.Enabled = True
            Else
                Me.tsbAddTab.Enabled = False
            End If
        End Sub
        ''' <summary>
        ''' Commits a pending edit. The box's name is the target tab's name plus ":tabedit", so
        ''' stripping the suffix gives the tab to rename. If several items match, the last one wins.
        ''' </summary>
        Private Sub EditTabFinished()
            Dim toEdit As ToolStripItem = Nothing
            For Each item As ToolStripItem In tsTabs.Items
                If InStr(item.Name, ":tabedit") > 0 Then
                    toEdit = CType(item, ToolStripTextBox)
                End If
            Next
            If Not toEdit Is Nothing Then
                Dim realname = Replace(toEdit.Name, ":tabedit", "")
                ' The typed text is read before the box is removed, and removing the box also
                ' disposes it.
                Dim newtext = toEdit.Text

                RemoveToolStripItem(toEdit)
                ' The key lookup returns Nothing when no tab has that name. This is the case for a
                ' box made by the add button, whose prefix is a fresh GUID.
                Dim realItem = CType(tsTabs.Items(realname), APIPlus.ToolStripBetterButton)
                If realItem Is Nothing Then
                    ' The new tab is created already checked, so OnCheckedChanged switches to it
                    ' at once. Its EditTabFinished call finds no box, because the box was removed
                    ' above.
                    realItem = CreateTab(System.Guid.NewGuid.ToString, newtext, True)
                Else
                    realItem.Text = toEdit.Text
                    If realItem.Visible = False Then
                        realItem.Visible = True
                    End If
                End If
                EnableDisableAdd()
            End If
        End Sub
        ''' <summary>
        ''' Tries the localized "Tab 1", "Tab 2", and so on, and returns the first name that no
        ''' strip item shows. The search stops after 8, and the last name tried is then returned.
        ''' </summary>
        Private Function GetNextTabName() As String
            Dim Result As String = ""
            Dim idx As Integer = 1
            While True
                Result = String.Format("{0} {1}", ResourceManager.GetResourceString(Me.GetType(), "Tab"), idx.ToString)
                Dim used = False
                For Each item As ToolStripItem In tsTabs.Items
                    If item.Text = Result Then
                        used = True
                        Exit For
                    End If
                Next
                If used = False Then Exit While
                idx += 1
                If idx > 8 Then Exit While
            End While
            Return Result
        End Function
        ''' <summary>
        ''' Moving focus away from the edit box commits the edit, just as Enter does.
        ''' </summary>
        Private Sub OnStripTextBoxLostFocus(ByVal sender As Object, ByVal e As EventArgs)
            EditTabFinished()
        End Sub
        ''' <summary>
        ''' Returns Nothing, and changes nothing, when an item with this name already exists. The
        ''' tab goes just before the last item. When it is the first tab, the count after insert is
        ''' 2 and it gets an 8-pixel left margin.
        ''' </summary>
        Private Function CreateTab(ByVal pstrName As String, ByVal pstrText As String, Optional pblnChecked As Boolean = False) As ToolStripBetterButton
            Dim newButton As ToolStripBetterButton = Nothing
            If Not tsTabs.Items.ContainsKey(pstrName) Then
                newButton = New ToolStripBetterButton
                ' The handler is attached before Checked is set, so creating a tab with
                ' pblnChecked True runs the full tab switch.
                AddHandler newButton.CheckedChanged, AddressOf OnCheckedChanged
                tsTabs.Items.Insert(tsTabs.Items.Count - 1, newButton)
                Dim marginleft = 0
                If tsTabs.Items.Count = 2 Then
                    marginleft = 8
                End If
                With newButton
                    .Name = pstrName
                    .Text = pstrText
                    .CheckOnClick = True
                    .DisplayStyle = ToolStripItemDisplayStyle.Text
                    .Margin = New Padding(marginleft, 0, 0, 0)
                    .Padding = New Padding(0)
                    .Checked = pblnChecked
                End With

                EnableDisableAdd()
            End If
            Return newButton
        End Function
        ''' <summary>
        ''' Each entry carries the tab's name and text, the host form's title, and AddMarketToTab as
        ''' a callback. Code holding an entry can then add a market to this tab.
        ''' </summary>
        Function GetTabListInfo() As List(Of QuoteboardTabInfo)
            Dim l As New List(Of QuoteboardTabInfo)
            Dim frm As frmCore = TryCast(Me.ParentForm, frmCore)
            If Not frm Is Nothing Then
                If tsTabs.Items.Count > 0 Then
                    ' Only ToolStripBetterButton items are listed, and tsbAddTab is skipped by
                    ' reference. The list is empty when the control is not hosted in an frmCore.
                    For Each item As ToolStripItem In tsTabs.Items
                        If TypeOf item Is APIPlus.ToolStripBetterButton AndAlso Not item Is tsbAddTab Then
                            l.Add(New QuoteboardTabInfo(item.Name, item.Text, frm.Text, AddressOf AddMarketToTab))
                        End If
                    Next
                End If
            End If
            Return l
        End Function

        ''' <summary>
        ''' Checks the target tab, which runs the tab switch, then reindexes rows and sets the index
        ''' column's sort to IDX_SORT_DIR. It then loads the market, passing the visible row count
        ''' taken after the switch. Nothing happens for a null argument or an unknown tab name.
        ''' </summary>
        Private Sub AddMarketToTab(tabinfo As QuoteboardTabInfo, market As Market)
            Try
                If Not tabinfo Is Nothing Then
                    If Not market Is Nothing Then
                        For Each item As ToolStripBetterButton In tsTabs.Items.OfType(Of ToolStripBetterButton)()
                            If item.Name = tabinfo.Name Then
                                item.Checked = True
                                ReindexRows(True)
                                If Not pgMarkets.SelectedGridLayout Is Nothing Then
                                    Dim col = pgMarkets.SelectedGridLayout.Columns(MColDataIndex.Index.ToString)
                                    If col IsNot Nothing Then
                                        col.SortDirection = IDX_SORT_DIR
                                    End If
                                End If
                                Dim count = pgMarkets.Rows.VisibleRows.Count
                                LoadMarket(market.Contract.ExchangeID, market.Contract.ContractID, market.MarketID, market.Display.ShortDescription(False), "", Integer.MaxValue, count, 0, item.Name, Nothing)
                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
        ''' <summary>
        ''' Enter and Escape are handled only while an edit text box is on the strip. In that case
        ''' Enter commits and Escape cancels. The key is still passed to the base class in every
        ''' case.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
            If keyData = Keys.Escape OrElse keyData = Keys.Enter Then
                Dim EditharMaharmin = False
                For Each item In tsTabs.Items
                    If TypeOf item Is ToolStripTextBox Then
                        EditharMaharmin = True
                        Exit For
                    End If
                Next
                If EditharMaharmin Then
                    If keyData = Keys.Enter Then
                        EditTabFinished()
                    Else
                        EditTabCanceled()
                    End If
                End If
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function
        ''' <summary>
        ''' Returns Nothing when the name is taken. A rename passes the hidden tab's index, so the
        ''' box appears in the tab's place; otherwise it goes before the last item. MaxLength caps a
        ''' tab name at 40 characters, and the width is at least 100.
        ''' </summary>
        Private Function CreateTextBox(ByVal pstrName As String, ByVal pstrText As String, Optional piWidth As Integer = 100, Optional piIndex As Integer = -1) As ToolStripTextBox
            Dim newitem As ToolStripTextBox = Nothing
            If Not tsTabs.Items.ContainsKey(pstrName) Then
                newitem = New ToolStripTextBox
                If piIndex >= 0 Then
                    tsTabs.Items.Insert(piIndex, newitem)
                Else
                    tsTabs.Items.Insert(tsTabs.Items.Count - 1, newitem)
                End If
                With newitem
                    .Name = pstrName
                    .Text = pstrText
                    .AutoSize = False
                    .MaxLength = 40
                    .Margin = New Padding(0)
                    .Padding = New Padding(0)
                    .Visible = True
                    .Width = Math.Max(100, piWidth)
                    .BorderStyle = BorderStyle.FixedSingle
                End With
                AddHandler newitem.LostFocus, AddressOf OnStripTextBoxLostFocus
                ' Focus goes to the box so typing lands there, and leaving the box later raises
                ' the LostFocus commit.
                newitem.Focus()

            End If
            Return newitem
        End Function
        ''' <summary>
        ''' Detaches the handler that matches the item's type before removing it, so a removed item
        ''' no longer calls back into this control. Items not on the strip and null are ignored, and
        ''' errors are traced.
        ''' </summary>
        Private Sub RemoveToolStripItem(ByVal poTSI As ToolStripItem)
            Try
                If Not poTSI Is Nothing Then
                    If tsTabs.Items.Contains(poTSI) Then
                        If TypeOf poTSI Is APIPlus.ToolStripBetterButton Then
                            Dim tbb = CType(poTSI, APIPlus.ToolStripBetterButton)
                            RemoveHandler tbb.CheckedChanged, AddressOf OnCheckedChanged
                        ElseIf TypeOf poTSI Is ToolStripTextBox Then
                            Dim ttb = CType(poTSI, ToolStripTextBox)
                            RemoveHandler ttb.LostFocus, AddressOf OnStripTextBoxLostFocus
                        End If
                        tsTabs.Items.Remove(poTSI)
                        ' A tab's edit box goes with its text box (under Mono, a paint of a box left
                        ' off its strip threw and ended the program).
                        If TypeOf poTSI Is ToolStripTextBox Then poTSI.Dispose()
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
        ''' <summary>
        ''' Hides the current tab and puts an edit box named "&lt;tab name&gt;:tabedit" at the tab's
        ''' index, as wide as the tab. Adding stays off until EnableDisableAdd runs after the edit
        ''' is committed or cancelled.
        ''' </summary>
        Private Sub mnuRename_Click(sender As Object, e As EventArgs) Handles mnuRename.Click
            Dim tab = GetCurrentTab()
            If Not tab Is Nothing Then
                tab.Visible = False
                tsbAddTab.Enabled = False
                Dim index = tsTabs.Items.IndexOf(tab)
                CreateTextBox(String.Format("{0}:tabedit", tab.Name), tab.Text, tab.Width, index)
            End If
        End Sub
        ''' <summary>
        ''' Runs only when the strip has more than 2 items. For example, two tabs plus one other
        ''' item gives 3, so a tab can be removed; a single tab gives 2, so nothing happens.
        ''' </summary>
        Private Sub RemoveTab()
            If tsTabs.Items.Count > 2 Then
                Dim tab = GetCurrentTab()
                If Not tab Is Nothing Then
                    Dim tabName = tab.Name
                    Dim todelete As New ArrayList
                    RemoveToolStripItem(tab)

                    Dim mgr As MarketGridRow
                    ' A row belongs to the removed tab when the MarketGridRow in cell 2 has a
                    ' TabID equal to the tab's name. Such rows are collected and removed after the
                    ' loop, so pgMarkets.Rows is not changed while it is being enumerated.
                    For Each row As GridRow In pgMarkets.Rows
                        mgr = CType(row(2), MarketGridRow)
                        If mgr.TabID = tabName Then
                            RemoveMarketGridRow(mgr)
                            todelete.Add(row)
                        End If
                    Next
                    If todelete.Count > 0 Then
                        For Each item As GridRow In todelete
                            pgMarkets.RemoveRow(item, False)
                        Next
                    End If
                End If
                EnableDisableAdd()
                If tsTabs.Items.Count > 1 Then
                    ' Checking the first item runs OnCheckedChanged, which switches the grid to
                    ' that tab. This cast expects item 0 to be a tab button.
                    CType(tsTabs.Items(0), APIPlus.ToolStripBetterButton).Checked = True
                End If
            End If
        End Sub
        Private Sub mnuRemoveTab_Click(sender As Object, e As EventArgs) Handles mnuRemoveTab.Click
            RemoveTab()
        End Sub
        ''' <summary>
        ''' Focus that lands on the tab strip is passed on to the grid.
        ''' </summary>
        Private Sub tsTabs_GotFocus(sender As Object, e As EventArgs) Handles tsTabs.GotFocus
            pgMarkets.Focus()
        End Sub

        Private Sub tsTabs_SizeChanged(sender As Object, e As EventArgs) Handles tsTabs.SizeChanged
            UpdateToolDisplay()
        End Sub

        Private Sub aaAltAccountPicker_SizeChanged(sender As Object, e As EventArgs) Handles aaAltAccountPicker.SizeChanged
            UpdateToolDisplay()
        End Sub


        ''' <summary>
        ''' The shared height is the strip's height, or the larger of that and the alternate-account
        ''' picker's preferred height when that picker is in use. Each assignment is guarded by an
        ''' equality check. Setting tsTabs.Height raises SizeChanged, which calls this method again,
        ''' and the second call then changes nothing.
        ''' </summary>
        Private Sub UpdateToolDisplay()

            Dim size = tsTabs.Height

            If mblnHasAlternateAccount Then
                size = Math.Max(tsTabs.Height, aaAltAccountPicker.GetPreferredSize(aaAltAccountPicker.Size).Height)
            End If
            If Not tsTabs.Height = size Then
                ' MinimumSize is raised along with Height, so layout cannot shrink the strip below
                ' the shared height.
                tsTabs.MinimumSize = New Size(0, size)
                tsTabs.Height = size
            End If
            If Not pnlHeader.Height = size Then
                pnlHeader.Height = size
            End If
            If Not tsbProperties.Height = size Then
                tsbProperties.Height = size
            End If
            If Not tsbNew.Height = tsTabs.Height Then
                tsbNew.Height = size
            End If
            If Not tsmfMarketFilter.Height = tsTabs.Height Then
                tsmfMarketFilter.Height = size
            End If
            If Not tsbDDERTD.Height = size Then
                tsbDDERTD.Height = size
            End If
            If Not tsbComparisonChart.Height = size Then
                tsbComparisonChart.Height = size
            End If
            If Not tssbTools.Height = size Then
                tssbTools.Height = size
            End If
            If Not tsTools.Height = size Then
                tsTools.Height = size
            End If
            If Not tscbLock.Height = size Then
                tscbLock.Height = size
            End If
            If Not aaAltAccountPicker.Height = size Then
                aaAltAccountPicker.Height = size
            End If
            If Not tsbWindowInfoShare.Height = size Then
                tsbWindowInfoShare.Height = size
            End If

        End Sub

        ''' <summary>
        ''' Adding is disabled while the name is typed. The box's prefix is a fresh GUID that
        ''' matches no tab, so committing creates a new tab under another new GUID name.
        ''' </summary>
        Private Sub tsbAddTab_Click(sender As Object, e As EventArgs) Handles tsbAddTab.Click
            tsbAddTab.Enabled = False
            CreateTextBox(String.Format("{0}:tabedit", System.Guid.NewGuid.ToString), GetNextTabName, 100, -1)
        End Sub


    End Class

End Namespace
