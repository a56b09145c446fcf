Imports System.Text
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Controllers.DragSort
Imports DALLEDEX.T4Grid.Extensions
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.APIPlus
Public Class frmAccountGroupSetup2
    Inherits frmTheme

    Private moCurAccountGroup As AccountGroup

    ''' <summary>
    ''' Column indexes into every row's value array, so each AddRow array must list its values in
    ''' this order. A RowID of "" marks the trailing "+" row, which carries only four values and is
    ''' not a group member.
    ''' </summary>
    Private Enum GridData
        RowID = 0
        Account = 1
        DeleteButton = 2
        Ratio = 3
        Type = 4
        Filter = 5
        FilterList = 6
        FilterButton = 7
    End Enum


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Layout is suspended until the panels, grid and controllers are set up.
        SuspendLayout()

        ' Add any initialization after the InitializeComponent() call.
        InitializeScreenText()
        ' With scaling off, the size below is used as plain pixels.
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Icon = Resources.GetIcon(IcoResource.Icon16AccountGroupSetup)

        ' Both pages fill pnlPages and only one shows at a time, so the client area fits the
        ' larger page plus the bottom bar. For example, 381x244 and 938x476 with a 30-high bar
        ' give 938x506.
        ClientSize = New System.Drawing.Size(Math.Max(pnlStart.Size.Width, pnlEditGroup.Size.Width), Math.Max(pnlStart.Size.Height, pnlEditGroup.Size.Height) + pnlBottom.Size.Height)

        pnlEditGroup.Dock = DockStyle.Fill
        pnlStart.Dock = DockStyle.Fill
        InitializeGrid()
        ' Turns ButtonValue cells into clickable buttons whose callbacks get the row's state.
        mButtonController = New UserEdit.ButtonController(grdAccounts)
        ' Lets members be reordered by dragging. Apply saves them in that order.
        mDragSortController = New DragSortController(grdAccounts)
        grdAccounts.RegisterController(mDragSortController)

        ResumeLayout(False)
    End Sub


    Public Sub Display()

        ' Errors are traced and not rethrown to the caller.
        Try
            SetPanel(pnlStart)
            TopMost = True
            ShowDialog(GlobalCore.Forms.MainForm)
        Catch ex As Exception
            Trace.WriteLine("frmAccountGroupSetup2::Display Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Shows one page and hides every other child of pnlPages. iscopy matters only when a current
    ''' group is set.
    ''' </summary>
    Private Sub SetPanel(ByVal oPanel As Panel, Optional ByVal iscopy As Boolean = False)

        For Each oControl As Control In pnlPages.Controls
            If oPanel Is oControl Then

            Else
                If oControl.Visible Then
                    oControl.Visible = False
                End If
            End If
        Next

        ' Set form defaults.
        Select Case oPanel.Name
            Case "pnlStart"

                ' Reloading the list would lose the selection, so it is restored afterwards,
                ' falling back to the first group.
                Dim oldSelected As Object = lstGroups.SelectedItem

                lstGroups.Items.Clear()
                For Each oItem As AccountItem In GlobalCore.AccountItemsGroup.Values
                    lstGroups.Items.Add(oItem)
                Next

                lstGroups.SelectedItem = oldSelected

                If lstGroups.SelectedItem Is Nothing AndAlso lstGroups.Items.Count > 0 Then
                    lstGroups.SelectedIndex = 0
                End If

                ' Change and Remove are disabled only when the list is empty.
                If lstGroups.SelectedItem Is Nothing Then
                    bbChange.Enabled = False
                    bbRemove.Enabled = False
                End If

                bbApply.Visible = False

                lstGroups.Focus()

            Case "pnlEditGroup"

            ' Rows are rebuilt from the current group each time the editor opens.
            grdAccounts.Rows.Clear()

            If moCurAccountGroup Is Nothing Then
                txtGroupName.Text = ""
                txtGroupName.Enabled = True
                txtGroupDescription.Text = ""
                bcbEnabled.Checked = True
                bcbSellReverse.Checked = False
                ' A new group starts enabled, not reversed, with a clip size of 1.
                numClipSize.Value = 1
                txtGroupName.Focus()
            Else
                If iscopy Then
                    txtGroupName.Enabled = True
                    txtGroupName.Text = ""
                    ' Called directly because setting Text to an unchanged value raises no
                    ' TextChanged. An empty name is under 5 characters, so Apply starts disabled.
                    Me.txtGroupName_TextChanged(txtGroupName, New System.EventArgs)
                    txtGroupDescription.Text = ""
                    ' The toggle is checked only for AccountEnabled.Enabled.
                    bcbEnabled.Checked = moCurAccountGroup.Enabled = AccountEnabled.Enabled
                    bcbSellReverse.Checked = moCurAccountGroup.SellReverse
                    numClipSize.Value = moCurAccountGroup.MaxClipSize
                    For iIndex As Integer = 0 To moCurAccountGroup.GroupMembers.Count - 1
                        Dim oMember As GroupMember = moCurAccountGroup.GroupMembers(iIndex)
                        Dim oItem As AccountItem = Nothing

                        ' Members whose account is not in AccountItems are not shown, and are
                        ' therefore dropped on Apply.
                        If GlobalCore.AccountItems.TryGetValue(oMember.Account.AccountID, oItem) Then
                            ' The filter is put in a new list so that picker edits change only the
                            ' grid until Apply.
                            Dim oFilter As New List(Of GroupMember.ContractFilter)(oMember.Contracts)
                            Dim sFilterDescription As String = GetFilterText(oFilter)
                            ' A fresh GUID identifies the row and is passed as state to both
                            ' buttons.
                            Dim sID As String = Guid.NewGuid.ToString

                            Dim row As GridRow = grdAccounts.AddRow(
                                New Object() {sID, oItem, New ButtonValue("X", AddressOf DeleteButtonClick, sID), oMember.Volume, oMember.MemberType, sFilterDescription, oFilter, New ButtonValue("...", AddressOf EditButtonClick, sID)})
                        End If
                    Next
                    ' Clearing the current group makes Apply create a new group rather than
                    ' overwrite the source.
                    moCurAccountGroup = Nothing
                    txtGroupName.Focus()
                Else
                    txtGroupName.Text = moCurAccountGroup.AccountNumber
                    ' An existing group's name cannot be changed.
                    txtGroupName.Enabled = False
                    ' Revalidates against the current group, so that the group's own name is not
                    ' treated as a clash.
                    Me.txtGroupName_TextChanged(txtGroupName, New System.EventArgs)
                    txtGroupDescription.Text = moCurAccountGroup.Display.Name
                    bcbEnabled.Checked = moCurAccountGroup.Enabled = AccountEnabled.Enabled
                    bcbSellReverse.Checked = moCurAccountGroup.SellReverse
                    numClipSize.Value = moCurAccountGroup.MaxClipSize
                    For iIndex As Integer = 0 To moCurAccountGroup.GroupMembers.Count - 1
                        Dim oMember As GroupMember = moCurAccountGroup.GroupMembers(iIndex)
                        Dim oItem As AccountItem = Nothing

                        If GlobalCore.AccountItems.TryGetValue(oMember.Account.AccountID, oItem) Then
                            Dim oFilter As New List(Of GroupMember.ContractFilter)(oMember.Contracts)
                            Dim sFilterDescription As String = GetFilterText(oFilter)
                            Dim sID As String = Guid.NewGuid.ToString

                            Dim row As GridRow = grdAccounts.AddRow(
                                New Object() {sID, oItem, New ButtonValue("X", AddressOf DeleteButtonClick, sID), oMember.Volume, oMember.MemberType, sFilterDescription, oFilter, New ButtonValue("...", AddressOf EditButtonClick, sID)})
                        End If
                        txtGroupDescription.Focus()
                    Next
                End If
            End If

            ' The "+" row is added only while some account is still unassigned.
            Dim oList As List(Of AccountItem) = GetAccountList(Nothing)
            If oList.Count > 0 Then
                grdAccounts.AddRow(New Object() {"", Nothing, New ButtonValue("+", AddressOf AddButtonClick, ""), Nothing})
            End If

            bbApply.Visible = True
        End Select

        ' Make selected panel visible.
        If Not oPanel.Visible Then
            oPanel.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Only typed keys are filtered: letters, digits and backspace, plus at most one "-" and one
    ''' "_".
    ''' </summary>
    Private Sub txtGroupName_KeyPress(ByVal sender As Object, ByVal e As  _
System.Windows.Forms.KeyPressEventArgs) Handles txtGroupName.KeyPress

        ' Names can be letters and numbers and also - & _
        If Char.IsLetterOrDigit(e.KeyChar) OrElse e.KeyChar = ControlChars.Back Then
            e.Handled = False
        ElseIf e.KeyChar.ToString = "-" AndAlso InStr(txtGroupName.Text, "-") = 0 Then
            e.Handled = False
        ElseIf e.KeyChar.ToString = "_" AndAlso InStr(txtGroupName.Text, "_") = 0 Then
            e.Handled = False
        Else
            e.Handled = True
        End If

    End Sub

    Private Sub txtGroupDescription_KeyPress(ByVal sender As Object, ByVal e  _
As System.Windows.Forms.KeyPressEventArgs) Handles txtGroupDescription.KeyPress

        ' Names can be letters and numbers and also - & _
        If Char.IsLetterOrDigit(e.KeyChar) OrElse e.KeyChar = ControlChars.Back Then
            e.Handled = False
        ElseIf e.KeyChar.ToString = " " Then
            e.Handled = False
        ElseIf e.KeyChar.ToString = "-" AndAlso InStr(txtGroupDescription.Text, "-") = 0 Then
            e.Handled = False
        ElseIf e.KeyChar.ToString = "_" AndAlso InStr(txtGroupDescription.Text, "_") = 0 Then
            e.Handled = False
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' A name is valid at 5 characters or more, and when no account other than the current group
    ''' has the same number ignoring case. For example, "desk1" clashes with an existing "DESK1". A
    ''' new group has no own account, so any match fails.
    ''' </summary>
    Private Sub txtGroupName_TextChanged(ByVal sender As Object, ByVal e As  _
System.EventArgs) Handles txtGroupName.TextChanged

        Dim bMatchFound As Boolean = True

        ' The accounts collection is enumerated under the host read lock, and the Finally block
        ' always releases it.
        GlobalCore.Host.EnterReadLock("frmAccountGroupSetup2::txtGroupName_TextChanged", -1)
        Try
            For Each oAccount As DALLEDEX.APIPlus.Account In GlobalCore.Accounts
                If oAccount.AccountNumber.ToUpper = txtGroupName.Text.ToUpper Then
                    If Not moCurAccountGroup Is Nothing Then
                        If oAccount.AccountID = moCurAccountGroup.AccountID Then
                            ' Same account so ok.
                        Else
                            ' Different account so fail.
                            bMatchFound = False
                            Exit For
                        End If
                    Else
                        ' New group so fail.
                        bMatchFound = False
                        Exit For
                    End If
                End If
            Next
        Catch oEx As Exception
            TraceException(TraceLevel.Error, oEx, "", "")
        Finally
            GlobalCore.Host.ExitLock("frmAccountGroupSetup2::txtGroupName_TextChanged")
        End Try

        ' Apply is enabled only while both the name and the description are valid.
        lblInvalidGroupName.Visible = (txtGroupName.Text.Length < 5 OrElse bMatchFound = False)
        bbApply.Enabled = Not lblInvalidGroupName.Visible AndAlso Not lblInvalidGroupDescription.Visible

    End Sub

    Private Sub txtGroupDescription_TextChanged(ByVal sender As Object, ByVal e As  _
System.EventArgs) Handles txtGroupDescription.TextChanged

        ' A description needs at least 5 characters, and the designer caps it at 20.
        lblInvalidGroupDescription.Visible = (txtGroupDescription.Text.Length < 5)
        bbApply.Enabled = Not lblInvalidGroupName.Visible AndAlso Not lblInvalidGroupDescription.Visible

    End Sub

    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click

        Close()

    End Sub


    ''' <summary>
    ''' A null current group means Add or Copy, so a new group is created from the name and
    ''' description. Members are cleared and rebuilt from the visible rows, so the grid order after
    ''' dragging becomes the member order.
    ''' </summary>
    Private Sub bbApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbApply.Click

        If moCurAccountGroup Is Nothing Then
            moCurAccountGroup = GlobalCore.Host.AccountData.Accounts.CreateNewGroup(txtGroupName.Text, txtGroupDescription.Text)
        Else
            ' No need to create.
        End If

        moCurAccountGroup.SetDescription(txtGroupDescription.Text)
        If bcbEnabled.Checked Then
            moCurAccountGroup.SetEnabled(AccountEnabled.Enabled)
        Else
            moCurAccountGroup.SetEnabled(AccountEnabled.Disabled)
        End If
        moCurAccountGroup.SetMaxClipSize(CType(numClipSize.Value, Integer))
        moCurAccountGroup.SetSellReverse(bcbSellReverse.Checked)

        ' Code updated to member based.
        moCurAccountGroup.GroupMembers.Clear()
        ' Transfer members here.
        For Each oRow As GridRow In grdAccounts.Rows.VisibleRows
            ' Skips the "+" row, whose RowID is empty.
            If Not String.IsNullOrWhiteSpace(oRow(0).ToString) Then
                Dim oMember As DALLEDEX.APIPlus.Account = GlobalCore.Host.AccountData.Accounts(DirectCast(oRow(1), AccountItem).AccountID)
                ' A row whose account can no longer be resolved is dropped from the group.
                If Not oMember Is Nothing Then
                    ' Volume comes from column 3, and the member type is stored as its integer
                    ' value in column 4.
                    Dim oGroupMember As GroupMember = moCurAccountGroup.GroupMembers.Add(oMember, CInt(oRow(3)), CType(CInt(oRow(4)), AccountGroup.MemberType))
                    ' The whole filter list from the hidden column is added to the member.
                    oGroupMember.Contracts.Add(DirectCast(oRow(6), List(Of GroupMember.ContractFilter)))
                End If
            End If
        Next

        ' Save user settings
        Dim oNode As System.Xml.XmlNode = CreateBlankUserSettingsNode()
        ' Settings are written into the node first and then persisted. Apply, Delete and Undelete
        ' all save in this order.
        GlobalCore.Accounts.SaveSettings(oNode)
        GlobalCore.SaveUserSettings(SharedUserSettingsType.AccountGroups, True)

        Close()

    End Sub

    Private Sub bbAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbAdd.Click

        moCurAccountGroup = Nothing
        SetPanel(pnlEditGroup)

    End Sub

    Private Sub bbCopy_Click(sender As Object, e As EventArgs) Handles bbCopy.Click

        If lstGroups.SelectedItem Is Nothing Then Exit Sub
        ' Copy opens the editor only when the selected item resolves to a group.
        moCurAccountGroup = DirectCast(GlobalCore.Accounts(DirectCast(lstGroups.SelectedItem, AccountItem).AccountID), AccountGroup)
        If moCurAccountGroup IsNot Nothing Then
            SetPanel(pnlEditGroup, True)
        End If

    End Sub

    Private Sub bbChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbChange.Click

        ' Exit if no selected item.
        If lstGroups.SelectedItem Is Nothing Then
            Exit Sub
        End If

        moCurAccountGroup = DirectCast(GlobalCore.Accounts(DirectCast(lstGroups.SelectedItem, AccountItem).AccountID), AccountGroup)
        SetPanel(pnlEditGroup)

    End Sub

    Private Sub bbRemove_Click(sender As Object, e As EventArgs) Handles bbRemove.Click

        ' Exit if no selected item.
        If lstGroups.SelectedItem Is Nothing Then
            Exit Sub
        End If

        moCurAccountGroup = DirectCast(GlobalCore.Accounts(DirectCast(lstGroups.SelectedItem, AccountItem).AccountID), AccountGroup)
        ' Remove toggles the flag. Undelete happens without confirmation, while delete asks first.
        ' Either way the list is reloaded.
        If moCurAccountGroup.Deleted Then
            ' Undelete the group.
            moCurAccountGroup.SetDeleted(False)

            ' Save user settings
            Dim oNode As System.Xml.XmlNode = CreateBlankUserSettingsNode()
            GlobalCore.Accounts.SaveSettings(oNode)
            GlobalCore.SaveUserSettings(SharedUserSettingsType.AccountGroups, True)
            SetPanel(pnlStart)
        Else
            ' Delete the group.
            If Dialogs.Confirm(Me,
                               $"Are you sure that you want to remove the {moCurAccountGroup.AccountNumber} {moCurAccountGroup.AccountName} group?",
                               "Remove Group", False, False, False, False, -1) Then
                moCurAccountGroup.SetDeleted(True)

                ' Save user settings
                Dim oNode As System.Xml.XmlNode = CreateBlankUserSettingsNode()
                GlobalCore.Accounts.SaveSettings(oNode)
                GlobalCore.SaveUserSettings(SharedUserSettingsType.AccountGroups, True)
                SetPanel(pnlStart)
            End If
        End If

    End Sub

    Private Sub lstGroups_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstGroups.DoubleClick

        bbChange_Click(sender, e)

    End Sub

    Private Sub lstGroups_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstGroups.SelectedValueChanged

        ' Exit if no selected item.
        If lstGroups.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' The Remove button text follows the selected group's Deleted flag.
        Dim oAccount As DALLEDEX.APIPlus.Account = DirectCast(GlobalCore.Accounts(DirectCast(lstGroups.SelectedItem, AccountItem).AccountID), AccountGroup)
        If oAccount.Deleted Then
            bbRemove.Text = ResourceManager.GetResourceString(Me.GetType, "Undelete Group")
        Else
            bbRemove.Text = ResourceManager.GetResourceString(Me.GetType, "Delete Group")
        End If

    End Sub

    Protected Sub InitializeScreenText()

        bbApply.Text = ResourceManager.GetResourceString(Me.GetType, "Save")
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        bbRemove.Text = ResourceManager.GetResourceString(Me.GetType, "Delete Group")
        bbChange.Text = ResourceManager.GetResourceString(Me.GetType, "Edit Group")
        bbAdd.Text = ResourceManager.GetResourceString(Me.GetType, "Add Group")

        lblWelcome.Text = ResourceManager.GetResourceString(Me.GetType, "Select a group or Add a new group", ResourceStringFormatType.ToOperatingSystem)
        lblInvalidGroupName.Text = ResourceManager.GetResourceString(Me.GetType, "Invalid Group Name")
        lblInvalidGroupDescription.Text = ResourceManager.GetResourceString(Me.GetType, "Invalid Group Description")
        lblGroupDescription.Text = ResourceManager.GetResourceString(Me.GetType, "Description", ResourceStringFormatType.ToOperatingSystem)
        lblGroupName.Text = ResourceManager.GetResourceString(Me.GetType, "Group Name", ResourceStringFormatType.ToOperatingSystem)
        lblSetRatios.Text = ResourceManager.GetResourceString(Me.GetType, "Click to edit ratios") & ". " & ResourceManager.GetResourceString(Me.GetType, "Drag rows to set account order")
        ' This is the unchecked text. The designer sets the checked text to "Enabled".
        bcbEnabled.Text = ResourceManager.GetResourceString(Me.GetType, "Disabled")
        lblEnabled.Text = ResourceManager.GetResourceString(Me.GetType, "Account Group", ResourceStringFormatType.ToOperatingSystem)
        lblClipSize.Text = ResourceManager.GetResourceString(Me.GetType, "Max Clip Size", ResourceStringFormatType.ToOperatingSystem)
        ' This is the unchecked text. The designer sets the checked text to "Same".
        bcbSellReverse.Text = ResourceManager.GetResourceString(Me.GetType, "Reverse")
        lblSellReverse.Text = ResourceManager.GetResourceString(Me.GetType, "Sell order", ResourceStringFormatType.ToOperatingSystem)
        Me.Text = ResourceManager.GetResourceString(Me.GetType, "Account Group Setup")

    End Sub

    ''' <summary>
    ''' One combo instance is shared by all rows and refilled before each edit.
    ''' </summary>
    Dim mAccountListCombo As ComboBoxEditor

    Private Sub InitializeGrid()
        grdAccounts.TextRenderMode = TextRenderMode.GDIPlus
        grdAccounts.AsyncMode = AsyncMode.Async

        'T4Grid grid layout properties ---------------------------------------

        'Maximum number of rows a grid will allow before dynamic adjusting to fit bestfit
        'setting a value of zero means no max
        grdAccounts.BestFitMaxRows = 0

        'Selection Mode
        'None = The Grid will not allow any selection
        'Row = The Grid will allow rows to be selected.
        'Range = The Grid will allow the rows to be selected in a range.
        'ExtendedMulti = The Grid will allow the rows to be selected in extended mode, similar to excel.
        grdAccounts.SelectionMode = SelectionMode.None

        'Focus Mode
        'None - Cursor Hidden
        'Cell - Focus Row and Column
        'Row - Focus Row - Column highlights on focus
        grdAccounts.FocusMode = FocusMode.Row


        'Define GroupMode
        'Construct option will create and display the groupheaders when constructed
        'Expansion option will create the group headers when they are first expanded,
        'and the sub-rows at that time.
        grdAccounts.GroupMode = GroupMode.Disabled


        'Define autosize options
        grdAccounts.AutoSizeOnFontChange = BestFitType.PreserveVisibleOrder
        grdAccounts.AutoSizeRowHeights = True


        'Define editing options
        grdAccounts.EditMode = EditMode.Deferred
        grdAccounts.AutoOpenComboEditors = True

        'Define RowHeader options
        grdAccounts.RowHeaderVisisble = True
        grdAccounts.RowHeaderWidth = 28

        'Define default row height
        grdAccounts.DefaultRowHeight = CInt(Fix(1.5 * grdAccounts.Font.Height))
        grdAccounts.DefaultGridStyles.Grid.AllMargins = 8

        'T4Grid column generation and categorization ------------------------

        grdAccounts.SetFindDataIndex(GridData.RowID)

        'Create the columns
        '-------------------------------------------------------------------------------------------------
        'ID
        Dim column As GridColumn = grdAccounts.AddColumn("RowID", "ID")
        column.DataIndex = GridData.RowID
        column.Visible = False

        '-------------------------------------------------------------------------------------------------
        'Delete button
        column = grdAccounts.AddColumn("DeleteButton", "Delete")
        column.DataIndex = GridData.DeleteButton

        'Set the value template for the column
        column.ValueTemplate = "XXX"

        'Specify the column width here in the event of auto column sizing.
        column.Width = 60

        'Default column alignment
        'UserEdit::VCENTER(2) bit, HCENTER(32) bit            Textedit will place the value text in the horizontal and vertical center of the cell
        column.Style.TextAlignment = (UserAlignment.HCENTER Or UserAlignment.VCENTER)

        '-------------------------------------------------------------------------------------------------

        'Account
        column = grdAccounts.AddColumn("Account", "Account")

        'Data index references the property of the datalink that the grid cell is bound to
        column.DataIndex = GridData.Account


        'Specify the column width here in the event of auto column sizing.
        column.Width = 200

        ' New combobox.
        mAccountListCombo = New UserEdit.Editors.ComboBoxEditor
        mAccountListCombo.DropDownStyle = ComboBoxStyle.DropDownList   'prevents the user from typing directly into the combo
        mAccountListCombo.DisplayMember = "ToString"                    'instructs the combo to use the items ToString as the display


        'Attach combo to column
        column.ColumnEditor = mAccountListCombo

        'Default column alignment
        'UserEdit::VCENTER(2) bit, HCENTER(32) bit            Textedit will place the value text in the horizontal and vertical center of the cell
        column.Style.TextAlignment = (UserAlignment.HCENTER Or UserAlignment.VCENTER)

        '-------------------------------------------------------------------------------------------------

        'Ratio
        column = grdAccounts.AddColumn("Ratio", "Volume")

        'Data index references the property of the datalink that the grid cell is bound to
        column.DataIndex = GridData.Ratio

        'Define the format string
        column.FormatType = FormatType.Numeric
        column.FormatString = "{0:0}"
        column.Editable = True
        Dim numeric As New NumericSpinEditor()
        ' Volume is limited to 1 through 99999.
        numeric.ValueRange = New DALLEDEX.T4Grid.Types.Range(Of Decimal)(1, 99999)
        numeric.Increment = 1
        numeric.DisplayFormat = "{0:0}"

        column.ColumnEditor = numeric

        'Specify the column width here in the event of auto column sizing.
        column.Width = 60

        'Default column alignment
        'UserEdit::VCENTER(2) bit, HCENTER(32) bit            Textedit will place the value text in the horizontal and vertical center of the cell
        column.Style.TextAlignment = (UserAlignment.HCENTER Or UserAlignment.VCENTER)

        '-------------------------------------------------------------------------------------------------

        'Type
        column = grdAccounts.AddColumn("Type", "Type")

        'Data index references the property of the datalink that the grid cell is bound to
        column.DataIndex = GridData.Type
        column.Editable = True
        Dim oEnum As New EnumEditor(Of AccountGroup.MemberType)
        column.ColumnEditor = oEnum


        'Specify the column width here in the event of auto column sizing.
        column.Width = 100

        'Default column alignment
        'UserEdit::VCENTER(2) bit, HCENTER(32) bit            Textedit will place the value text in the horizontal and vertical center of the cell
        column.Style.TextAlignment = (UserAlignment.HCENTER Or UserAlignment.VCENTER)

        '-------------------------------------------------------------------------------------------------

        'Filters description
        column = grdAccounts.AddColumn("Filter", "Filter")

        'Data index references the property of the datalink that the grid cell is bound to
        column.DataIndex = GridData.Filter

        'Specify the column width here in the event of auto column sizing.
        column.Width = 400

        'Default column alignment
        'UserEdit::VCENTER(2) bit, HCENTER(32) bit            Textedit will place the value text in the horizontal and vertical center of the cell
        column.Style.TextAlignment = (UserAlignment.HCENTER Or UserAlignment.VCENTER)

        'Stretch the column to fill the remaining width of the grid
        column.Stretch = 1

        '-------------------------------------------------------------------------------------------------

        'Filters List
        column = grdAccounts.AddColumn("FilterList", "FilterList")

        'Data index references the property of the datalink that the grid cell is bound to
        column.DataIndex = GridData.FilterList

        ' Holds the filter list object. The visible Filter column shows its text.
        column.Visible = False

        '-------------------------------------------------------------------------------------------------

        'Edit Button
        column = grdAccounts.AddColumn("FilterButton", "Edit")

        'Data index references the property of the datalink that the grid cell is bound to
        column.DataIndex = GridData.FilterButton

        'Set the value template for the column
        column.ValueTemplate = "XXX"

        'Specify the column width here in the event of auto column sizing.
        column.Width = 60

        'Default column alignment
        'UserEdit::VCENTER(2) bit, HCENTER(32) bit            Textedit will place the value text in the horizontal and vertical center of the cell
        column.Style.TextAlignment = (UserAlignment.HCENTER Or UserAlignment.VCENTER)

    End Sub


    Dim mButtonController As UserEdit.ButtonController
    Private WithEvents mDragSortController As DragSortController

    ''' <summary>
    ''' If the picker is cancelled, the filter is left unchanged. On OK, the list held in the hidden
    ''' FilterList cell is emptied and refilled in place. Picking nothing leaves an empty list and
    ''' empty text.
    ''' </summary>
    Public Sub EditButtonClick(ByVal state As Object)

        Dim row As GridRow = grdAccounts.FindRow(state)
        Dim oCList As List(Of DALLEDEX.APIPlus.Contract) = New List(Of DALLEDEX.APIPlus.Contract)
        If GlobalCore.Host.MarketData.ContractMultiPicker(
            oCList, "Contract Picker", "Select the exchanges and contracts for this account:", Nothing, Nothing, Nothing) Then
            Dim resultList As List(Of GroupMember.ContractFilter) = DirectCast(row(GridData.FilterList), List(Of GroupMember.ContractFilter))
            resultList.Clear()
            For Each oContract As Contract In oCList
                resultList.Add(New GroupMember.ContractFilter(GlobalCore.Host, oContract.ExchangeID, oContract.ContractID))
            Next
            Dim resultText As String = GetFilterText(resultList)
            grdAccounts.UpdateRow(row, New Integer() {GridData.Filter, GridData.FilterList}, New Object() {resultText, resultList})
            grdAccounts.BestFit(BestFitType.PreserveVisibleOrder)
        End If

    End Sub

    ''' <summary>
    ''' Replaces the "+" row with a member row for the first free account in sort order, with volume
    ''' 1 and member type Last. With no free account the new row has no account.
    ''' </summary>
    Public Sub AddButtonClick(ByVal state As Object)

        Dim row As GridRow = grdAccounts.FindRow(state)

        grdAccounts.RemoveRow(row)

        Dim Item As AccountItem = Nothing
        Dim oList As List(Of AccountItem) = GetAccountList(Nothing)
        If oList.Count > 0 Then
            Item = oList(0)
        End If

        Dim sID As String = Guid.NewGuid.ToString

        grdAccounts.AddRow(New Object() {
                           sID, Item, New ButtonValue("X", AddressOf DeleteButtonClick, sID), 1,
                           AccountGroup.MemberType.Normal, "", New List(Of GroupMember.ContractFilter), New ButtonValue("...", AddressOf EditButtonClick, sID)})

        ' The free list was taken before the new row claimed an account, so "+" returns only if
        ' another is still free. With 3 free, the row takes one and "+" returns; with 1 free, it
        ' does not.
        If oList.Count > 1 Then
            grdAccounts.AddRow(New Object() {"", Nothing, New ButtonValue("+", AddressOf AddButtonClick, ""), Nothing})
        End If

    End Sub

    ''' <summary>
    ''' Removing a member frees its account, so "+" is restored if it is missing and an account is
    ''' free.
    ''' </summary>
    Public Sub DeleteButtonClick(ByVal state As Object)

        Dim row As GridRow = grdAccounts.FindRow(state)

        grdAccounts.RemoveRow(row)

        If grdAccounts.FindRow("") Is Nothing Then
            Dim oList As List(Of AccountItem) = GetAccountList(Nothing)
            If oList.Count > 0 Then
                grdAccounts.AddRow(New Object() {"", Nothing, New ButtonValue("+", AddressOf AddButtonClick, ""), Nothing})
            End If
        End If

    End Sub

    ''' <summary>
    ''' The "+" row gets no editor. The account column's shared combo is refilled on each edit, so
    ''' no two members can be given the same account.
    ''' </summary>
    Private Sub grdAccounts_CustomGridCellEditor(sender As Object, e As CustomGridCellEditorEventArgs) Handles grdAccounts.CustomGridCellEditor

        If String.IsNullOrWhiteSpace(e.Row(0).ToString) Then
            e.Editor = Nothing
            Exit Sub
        End If
        If e.Column.DataIndex = GridData.Account Then
            mAccountListCombo.Items.Clear()
            Dim oList As List(Of AccountItem) = GetAccountList(e.Row)
            For Each oItem As AccountItem In oList
                mAccountListCombo.Items.Add(oItem)
            Next
            e.Editor = mAccountListCombo
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' With no row given, every account already in the grid is excluded, which yields the free
    ''' accounts. With a row given, that row keeps its own account so its combo can still show it.
    ''' </summary>
    Private Function GetAccountList(ByVal pRow As GridRow) As List(Of AccountItem)

        ' Build a new list.
        Dim oList As New List(Of AccountItem)
        oList.AddRange(GlobalCore.AccountItemsHost.Values)

        ' Remove grid rows from list.
        For Each row As GridRow In grdAccounts.Rows.VisibleRows
            ' Rows are matched by RowID. The "+" row has no account, so removing it from the list
            ' changes nothing.
            If pRow Is Nothing OrElse row(0).ToString <> pRow(0).ToString Then
                oList.Remove(DirectCast(row(GridData.Account), AccountItem))
            End If
        Next

        ' Sort list.
        oList.Sort(Function(a, b) a.ToString.CompareTo(b.ToString))

        ' Return results.
        GetAccountList = oList

    End Function

    ''' <summary>
    ''' The "+" row cannot be dragged.
    ''' </summary>
    Private Sub mDragSortController_BeginDragSort(ByVal sender As Object, ByVal e As BeginDragSortEventArgs) Handles mDragSortController.BeginDragSort

        If e.HitInfo.Row Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(e.HitInfo.Row(0).ToString) Then
            e.BeginDragging = False
        End If

    End Sub

    Private Sub mDragSortController_CanSwapRows(ByVal sender As Object, ByVal e As CanSwapRowsEventArgs) Handles mDragSortController.CanSwapRows

        ' No row may swap with the "+" row, so it stays last.
        If e.SwapRow Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(e.SwapRow(0).ToString) Then
            e.CanSwap = False
        End If

    End Sub

    ''' <summary>
    ''' Contracts that cannot be found are skipped, and the rest are listed one per line. A null or
    ''' empty filter gives "".
    ''' </summary>
    Private Function GetFilterText(filter As List(Of GroupMember.ContractFilter)) As String
        Dim resultText As String = ""
        If filter IsNot Nothing Then
            Dim oList As New List(Of DALLEDEX.APIPlus.Contract)
            For Each oContractFilter As GroupMember.ContractFilter In filter
                Dim oContract As DALLEDEX.APIPlus.Contract =
                        GlobalCore.Host.MarketData.GetContract(oContractFilter.ExchangeID, oContractFilter.ContractID)
                If oContract IsNot Nothing Then
                    oList.Add(oContract)
                End If
            Next
            Dim sb As New StringBuilder
            Dim first As Boolean = True
            For Each oContract As Contract In oList
                If first Then
                    first = False
                Else
                    sb.AppendLine()
                End If
                sb.Append(oContract.Display.FullDescription(True))
            Next
            resultText = sb.ToString
        End If
        Return resultText
    End Function


    Public Overrides Sub OnThemeChanged(sender As Object, e As System.EventArgs)

        MyBase.OnThemeChanged(sender, e)
        ' Theming is skipped while the form is being disposed, and errors are traced rather than
        ' thrown.
        If Not Disposing Then
            Try
                ThemeController.ApplyThemeToGrid(grdAccounts)
                Invalidate()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If

    End Sub

    Private Sub frmAccountGroupSetup2_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Applies the current theme once, when the form loads.
        Me.OnThemeChanged(Theme.Instance, EventArgs.Empty)
    End Sub

End Class
