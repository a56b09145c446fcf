' Shows the data behind one chart in a grid, in its own window. The constructor gets a grid
' controller from the chart, and every export, price-format change and study switch goes through
' that controller. Each study on the chart gets a toolbar button; clicking one makes it the
' controller's current study and rebuilds the tree of checkable columns, whose checks show or hide
' grid columns. The window takes its title from its parent chart form and closes when that form
' closes. It rebuilds its study buttons whenever the chart's configuration changes.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.ChartData.DataInspection
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports System.Windows.Forms

Public Class frmChartDataInspection
    Inherits frmTheme

    ''' <summary>
    ''' InitializeComponent must run first because every later line uses designer controls.
    ''' </summary>
    Public Sub New(ByVal poChart As TradeChart, ByVal poParentForm As Form)
        Me.InitializeComponent()
        _Chart = poChart
        _ParentChartForm = poParentForm
     
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None

        Me.toolStrip1.Renderer = StandardRenderer.DefaultBorderlessLabelRenderer
        ' Filling the price combo sets its SelectedIndex, which raises
        ' PriceDisplayCombo_SelectedIndexChanged before _GridController is assigned below; that
        ' handler's Nothing check covers this.
        Me.InitializeScreenText()

        'debug:
        Me.splitContainer1.Panel1Collapsed = True

        ' BestFitMaxRows is set before BestFitAllColumns so that the limit applies to this first
        ' column fit.
        _GridController = Me.Chart.GetDataInspectionGridController(Me.ChartDataGrid)
        Me.ChartDataGrid.BestFitMaxRows = 10
        Me.ChartDataGrid.BestFitAllColumns()
        ' Configuration changes rebuild the study buttons, parent title changes retitle this
        ' window, and closing the parent closes this window too.
        AddHandler Me.Chart.ConfigurationChanged, AddressOf Me.Chart_ConfigurationChanged
        AddHandler Me.ParentChartForm.TextChanged, AddressOf Me.ParentChartForm_TextChanged
        AddHandler Me.ParentChartForm.FormClosing, AddressOf Me.ParentChartForm_FormClosing

        'set default control state:
        Me.ExportButton.ImageResource = PngResource.Export
        ' The split button's main part runs whatever EventHandler is stored in its Tag. It starts
        ' as clipboard export, and each export handler stores itself there, so the button repeats
        ' the export chosen last.
        Me.ExportButton.Tag = New EventHandler(AddressOf Me.exportToClipboardToolStripMenuItem_Click)
        Me.exportToClipboardToolStripMenuItem.ImageResource = PngResource.Export
        Me.exportToFileToolStripMenuItem.ImageResource = PngResource.Save
        Me.EditColumnsButton.ImageResource = PngResource.Edit
        Me.PrintDataButton.Visible = False
        Me.PrintDataButton.ImageResource = PngResource.Print

        ' The theme is applied to the grid and tree only when the form doesn't override the global
        ' flat style.
        If Not Me.OverrideGlobalFlatStyle Then
            ThemeController.ApplyThemeToGrid(Me.ChartDataGrid)
            Me.treeView1.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        End If
    End Sub

    ''' <summary>
    ''' The title is set here because ParentChartForm_TextChanged only fires on later title changes.
    ''' Study buttons are first built here, once the controller from the constructor exists.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.Text = Me.ParentChartForm.Text & " (Data)"
        Me.RefreshStudyButtons()
    End Sub

#Region "Object Initialization "

    ''' <summary>
    ''' Assigned once in the constructor and never replaced.
    ''' </summary>
    Private ReadOnly _ParentChartForm As Form
    Private ReadOnly _Chart As TradeChart
    Private ReadOnly _GridController As DataInspectionGridController

#End Region

#Region " Properties "

    Private ReadOnly Property ParentChartForm() As Form
        Get
            Return _ParentChartForm
        End Get
    End Property

    Private ReadOnly Property Chart() As TradeChart
        Get
            Return _Chart
        End Get
    End Property

    Private ReadOnly Property GridController() As DataInspectionGridController
        Get
            Return _GridController
        End Get
    End Property

#End Region

#Region " Toolbar Button Methods "

    ''' <summary>
    ''' Toggles the first panel of the split container, which the constructor collapses at start.
    ''' </summary>
    Private Sub EditColumnsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditColumnsButton.Click
        Me.splitContainer1.Panel1Collapsed = Not Me.splitContainer1.Panel1Collapsed
    End Sub

    ''' <summary>
    ''' Passes False, where the copy-rows menu item passes True and is enabled only when rows are
    ''' selected. A success or failure message is shown either way.
    ''' </summary>
    Private Sub exportToClipboardToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles exportToClipboardToolStripMenuItem.Click
        Try
            Me.GridController.ExportToClipboard(False)
            MessageBox.Show(ResourceManager.GetResourceString(Me.GetType(), "The data has been successfully copied to the clipboard."), ResourceManager.GetResourceString(Me.GetType(), "Export Complete"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.exportToClipboardToolStripMenuItem_Click(), Error exporting data: {0}", ex)
            MessageBox.Show(ResourceManager.GetResourceString(Me.GetType(), "Failed to copy to the clipboard."), ResourceManager.GetResourceString(Me.GetType(), "Export Failed"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        ' This runs after success and after failure alike, making clipboard export the split
        ' button's default.
        Me.ExportButton.ImageResource = PngResource.Export
        Me.ExportButton.Tag = New EventHandler(AddressOf Me.exportToClipboardToolStripMenuItem_Click)
    End Sub

    ''' <summary>
    ''' The inner Try catches failures of the export itself, and the outer one catches failures
    ''' while preparing or showing the dialog; both report the same message. A file name that is
    ''' blank after trimming skips the export without a message.
    ''' </summary>
    Private Sub exportToFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles exportToFileToolStripMenuItem.Click
        Using sfd As New SaveFileDialog
            Try
                sfd.Filter = "CSV Files (*.csv)|*.csv|Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
                ' With DefaultExt set, the dialog adds .csv to a name typed without an extension.
                sfd.DefaultExt = "csv"
                sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                Dim result As DialogResult = sfd.ShowDialog(Me)
                If result = Windows.Forms.DialogResult.OK AndAlso Not String.IsNullOrEmpty(sfd.FileName.Trim) Then
                    Try
                        Me.GridController.ExportToFile(sfd.FileName.Trim, False)
                        MessageBox.Show(String.Format(ResourceManager.GetResourceString(Me.GetType(), "The data has been written to file") & " '{0}'", sfd.FileName.Trim), ResourceManager.GetResourceString(Me.GetType(), "Export Complete"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                    Catch ex As Exception
                        ErrorTrace("DataInspectionForm.exportToFileToolStripMenuItem_Click(), Error exporting data: {0}", ex)
                        MessageBox.Show(ResourceManager.GetResourceString(Me.GetType(), "Export failed."), ResourceManager.GetResourceString(Me.GetType(), "Export Failed"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    End Try
                End If
            Catch ex As Exception
                ErrorTrace("DataInspectionForm.exportToFileToolStripMenuItem_Click(), Error: {0}", ex)
                MessageBox.Show(ResourceManager.GetResourceString(Me.GetType(), "Export failed."), ResourceManager.GetResourceString(Me.GetType(), "Export Failed"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
        End Using
        ' Makes file export the split button's default, even when the dialog was cancelled.
        Me.ExportButton.ImageResource = PngResource.Save
        Me.ExportButton.Tag = New EventHandler(AddressOf Me.exportToFileToolStripMenuItem_Click)
    End Sub

    ''' <summary>
    ''' The fallback to clipboard export is used only if the Tag no longer holds an EventHandler.
    ''' </summary>
    Private Sub ExportButton_ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportButton.ButtonClick
        Dim ehndlr As EventHandler = TryCast(Me.ExportButton.Tag, EventHandler)
        If ehndlr IsNot Nothing Then
            ehndlr.Invoke(sender, e)
        Else
            Me.exportToClipboardToolStripMenuItem_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' The focused cell's display text is captured into the menu item's Tag when the menu opens, so
    ''' the copy uses that text even if focus changes afterwards.
    ''' </summary>
    Private Sub GridContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles GridContextMenuStrip.Opening
        'enable based on selection status:
        If Me.ChartDataGrid.FocusedColumn IsNot Nothing AndAlso Me.ChartDataGrid.FocusedRow IsNot Nothing Then
            Dim txt As String = Me.ChartDataGrid.FocusedRow.GetCellDisplayValue(Me.ChartDataGrid.FocusedColumn)
            ' Only a null display value disables the item; an empty string still enables it and
            ' copies empty text.
            If Not Object.Equals(txt, Nothing) Then
                Me.copyCellToolStripMenuItem.Tag = txt
                Me.copyCellToolStripMenuItem.Enabled = True
            Else
                Me.copyCellToolStripMenuItem.Tag = Nothing
                Me.copyCellToolStripMenuItem.Enabled = False
            End If
        Else
            Me.copyCellToolStripMenuItem.Tag = Nothing
            Me.copyCellToolStripMenuItem.Enabled = False
        End If

        If Me.ChartDataGrid.SelectedRows.Length > 0 Then
            Me.copyRowsToolStripMenuItem.Enabled = True
        Else
            Me.copyRowsToolStripMenuItem.Enabled = False
        End If
    End Sub

    Private Sub copyCellToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles copyCellToolStripMenuItem.Click
        Try
            Dim dao As New DataObject
            dao.SetText(CStr(Me.copyCellToolStripMenuItem.Tag), System.Windows.Forms.TextDataFormat.Text)
            ' True keeps the data on the clipboard after the application exits. The clipboard is
            ' tried up to 3 times, 100 ms apart, if another process holds it; a failure is only
            ' traced.
            Clipboard.SetDataObject(dao, True, 3, 100)
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.copyCellToolStripMenuItem(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub copyRowsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles copyRowsToolStripMenuItem.Click
        Try
            ' Failures here are only traced, with no message to the user.
            Me.GridController.ExportToClipboard(True)
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.exportToClipboardToolStripMenuItem_Click(), Error exporting data: {0}", ex)
        End Try
    End Sub

    Private Sub PrintDataButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrintDataButton.Click
        WarnTrace("DataInspectionForm.PrintDataButton_Click()")
    End Sub

    ''' <summary>
    ''' The item's Value is turned into the enum through its integer value. The GridController check
    ''' matters because this event fires during construction, before the controller is assigned.
    ''' </summary>
    Private Sub PriceDisplayCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PriceDisplayCombo.SelectedIndexChanged
        If Me.PriceDisplayCombo.SelectedItem IsNot Nothing AndAlso TypeOf Me.PriceDisplayCombo.SelectedItem Is EnumValue Then
            If Me.GridController IsNot Nothing Then
                Try
                    Dim typ As EnumValue = TryCast(Me.PriceDisplayCombo.SelectedItem, EnumValue)
                    Dim formatval As DataGridPriceDisplayType = CType(CInt(typ.Value), DataGridPriceDisplayType)
                    Me.GridController.PriceFormat = formatval
                Catch ex As Exception
                    ErrorTrace("DataInspectionForm.PriceDisplayCombo_SelectedIndexChanged(), Error: {0}", ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' ItemClicked fires for every toolbar item, but only items tagged with a MarketStudy are study
    ''' buttons. Study buttons are created with CheckOnClick off, so this loop sets the check marks
    ''' itself, leaving only the clicked one checked. The tree is rebuilt after CurrentStudy changes
    ''' because it is built from the grid's columns.
    ''' </summary>
    Private Sub toolStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles toolStrip1.ItemClicked
        Dim study As MarketStudy = TryCast(e.ClickedItem.Tag, MarketStudy)
        If study IsNot Nothing Then
            Me.GridController.CurrentStudy = study
            Me.UpdateColumnTreeView()
            For Each item As ToolStripItem In Me.toolStrip1.Items
                Dim istudy As MarketStudy = TryCast(item.Tag, MarketStudy)
                If istudy IsNot Nothing Then
                    Dim bt As ToolStripButton = TryCast(item, ToolStripButton)
                    If bt IsNot Nothing Then
                        If Not bt Is e.ClickedItem Then
                            bt.Checked = False
                        Else
                            bt.Checked = True
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Setting Checked in code raises AfterCheck with Action Unknown, so the nested events from the
    ''' parent and child updates below are ignored, which stops them from feeding back into each
    ''' other. BeginUpdate batches the column visibility changes, and Finally always balances it
    ''' with EndUpdate.
    ''' </summary>
    Private Sub treeView1_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeView1.AfterCheck
        Me.ChartDataGrid.BeginUpdate()
        Try
            Select Case e.Action
                Case Is <> TreeViewAction.Unknown
                    ' A column node sets its column's visibility, then its group node is checked
                    ' only if all its siblings are. For example, with three columns under Bars,
                    ' unchecking one unchecks Bars, and checking it again rechecks Bars.
                    If TypeOf e.Node.Tag Is GridColumn Then
                        CType(e.Node.Tag, GridColumn).Visible = e.Node.Checked
                        Dim par_is_checked As Boolean = True
                        For Each cn As TreeNode In e.Node.Parent.Nodes
                            If Not cn.Checked Then
                                par_is_checked = False
                            End If
                        Next
                        e.Node.Parent.Checked = par_is_checked
                    Else
                        ' A group node passes its check state to every child and to their columns.
                        For Each cn As TreeNode In e.Node.Nodes
                            cn.Checked = e.Node.Checked
                            If TypeOf cn.Tag Is GridColumn Then
                                CType(cn.Tag, GridColumn).Visible = cn.Checked
                            End If
                        Next
                    End If
            End Select
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.treeView1_AfterCheck(), Error: {0}", ex)
        Finally
            Me.ChartDataGrid.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilding here is what makes added, removed or relabelled studies show on the toolbar.
    ''' </summary>
    Private Sub Chart_ConfigurationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.RefreshStudyButtons()
    End Sub

    Public Sub ParentChartForm_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Text = Me.ParentChartForm.Text & " (Data)"
    End Sub

    Private Sub ParentChartForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Me.Close()
    End Sub

    Public Sub RestoreWindow()
        Try
            Throw New DALLEDEX.T4Chart.NotImplementedException("Not implemented.")
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.RestoreWindow(), Error: {0}", ex)
        End Try
    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' The combo lists the values of DataGridPriceDisplayType in the order ConfigUtil returns them,
    ''' and selects the first.
    ''' </summary>
    Private Sub InitializeScreenText()
        Me.EditColumnsButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Edit columns")
        Me.ExportButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Export data")
        Me.exportToClipboardToolStripMenuItem.Text = ResourceManager.GetResourceString(Me.GetType(), "Export to clipboard")
        Me.exportToFileToolStripMenuItem.Text = ResourceManager.GetResourceString(Me.GetType(), "Export to file")
        Me.PrintDataButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")

        Me.PriceDisplayCombo.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Change how prices are displayed")
        Me.PriceDisplayCombo.Items.Clear()
        Dim enumInfo() As EnumValue = ConfigUtil.GetEnumValues(GetType(DataGridPriceDisplayType))
        For Each iinfo As EnumValue In enumInfo
            Me.PriceDisplayCombo.Items.Add(iinfo)
        Next
        Me.PriceDisplayCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Existing study buttons are indexed by StudyID and all removed, then one button per chart
    ''' study is added back in the chart's order. Existing button objects are reused, keeping their
    ''' check state, and new ones are created for new studies; buttons of studies no longer on the
    ''' chart are not added back. For example, with buttons A, B and C and B current, if the chart
    ''' now has A and C, B is dropped, no active study is found, and A becomes current and checked.
    ''' </summary>
    Private Sub RefreshStudyButtons()
        Dim btdict As New Dictionary(Of String, ToolStripBetterButton)
        Dim activestudy As MarketStudy = Nothing
        'map exist buttons:
        For Each item As ToolStripItem In Me.toolStrip1.Items
            Dim st As MarketStudy = TryCast(item.Tag, MarketStudy)
            If st IsNot Nothing Then
                ' Indexer assignment lets a repeated StudyID overwrite the entry instead of
                ' throwing.
                btdict(st.StudyID) = TryCast(item, ToolStripBetterButton)
            End If
        Next
        'recreate all buttons as necessary:
        Me.toolStrip1.SuspendLayout()
        Try
            'clear existing buttons
            For Each bt As ToolStripItem In btdict.Values
                ' Removing and re-adding places the study buttons after all other toolbar items,
                ' in the chart's study order.
                Me.toolStrip1.Items.Remove(bt)
            Next

            'create all study buttons:
            For i As Integer = 0 To Me.Chart.Studies.Count - 1
                Dim st As MarketStudy = Me.Chart.Studies.Item(i)
                Dim item As ToolStripBetterButton = Nothing
                If btdict.TryGetValue(st.StudyID, item) Then
                    btdict.Remove(st.StudyID)
                    ' The active study is only found among reused buttons, so on first load the
                    ' fallback below always runs.
                    If st.StudyID = Me.GridController.CurrentStudy.StudyID Then
                        activestudy = st
                    End If
                Else
                    item = New ToolStripBetterButton
                    item.CheckOnClick = False
                    item.AutoSize = True
                End If
                ' Tag and Text are refreshed on reused buttons too, so label changes show.
                item.Tag = st
                item.Text = st.Label
                item.AutoSize = True
                Me.toolStrip1.Items.Add(item)
            Next
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.RefreshStudyButtons(), Error: {0}", ex)
        Finally
            Me.toolStrip1.ResumeLayout()
        End Try

        'ensure active study buttons is checked:
        If activestudy Is Nothing Then 'gets lost as base studies removed
            ' When the current study wasn't matched, the first chart study becomes current, the
            ' column tree is rebuilt, and only its button is checked.
            Dim bstudy As MarketStudy = Me.Chart.Studies(0)
            Me.GridController.CurrentStudy = bstudy
            Me.UpdateColumnTreeView()
            For Each item As ToolStripItem In Me.toolStrip1.Items
                Dim bt As ToolStripBetterButton = TryCast(item, ToolStripBetterButton)
                If bt IsNot Nothing Then
                    If TypeOf bt.Tag Is MarketStudy Then
                        If CType(item.Tag, MarketStudy).StudyID Is bstudy.StudyID Then
                            bt.Checked = True
                        Else
                            bt.Checked = False
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Groups the grid's columns into tree nodes by the StudyID in each column's ColumnTag. Columns
    ''' with no tag or an empty StudyID go under the fixed Bars node. Other studies get a node the
    ''' first time one of their columns is seen, labelled with the study's label. Each column node's
    ''' check mirrors the column's visibility; AfterCheck ignores these changes because they are
    ''' made in code.
    ''' </summary>
    Private Sub UpdateColumnTreeView()
        Me.treeView1.BeginUpdate()
        Try
            Me.treeView1.Nodes.Clear()
            'create tree for studies:
            Dim dict As New Dictionary(Of String, TreeNode)
            'bars pre-done (first group)
            Dim btn As New TreeNode("Bars")
            btn.Checked = True
            Me.treeView1.Nodes.Add(btn)
            ' Bars is stored under the empty key, though empty IDs are handled by the first branch
            ' below without a lookup.
            dict.Item("") = btn

            For Each col As GridColumn In Me.ChartDataGrid.Columns 'careful not to modify the collection
                ' A Tag of any type other than ColumnTag makes DirectCast throw; the outer Catch
                ' traces it and leaves the tree as far as it was built.
                Dim studyid As String = If(col.Tag Is Nothing, "", DirectCast(col.Tag, DataInspectionGridController.ColumnTag).StudyID)
                Dim studynode As TreeNode = Nothing

                If String.IsNullOrEmpty(studyid) Then
                    'base column
                    Dim cnode As New TreeNode(col.Caption)
                    cnode.Tag = col
                    cnode.Checked = col.Visible
                    btn.Nodes.Add(cnode)
                ElseIf dict.TryGetValue(studyid, studynode) Then
                    'node exists
                    Dim cnode As New TreeNode(col.Caption)
                    cnode.Tag = col
                    cnode.Checked = col.Visible
                    studynode.Nodes.Add(cnode)
                Else
                    'create new study node
                    Dim mstudy As MarketStudy = Me.Chart.Studies(studyid)
                    If mstudy IsNot Nothing Then
                        studynode = New TreeNode(mstudy.Label)
                        studynode.Checked = True
                        Me.treeView1.Nodes.Add(studynode)
                        dict.Item(mstudy.StudyID) = studynode
                        'col:
                        Dim cnode As New TreeNode(col.Caption)
                        cnode.Tag = col
                        cnode.Checked = col.Visible
                        studynode.Nodes.Add(cnode)
                    Else
                        ' Columns whose study the chart cannot find are traced and left out of the
                        ' tree.
                        ErrorTrace("DataInspectionForm.UpdateColumnTreeView(), StudyID not found: {0}", studyid)
                    End If
                End If
            Next
            ' All groups are expanded so every column checkbox is visible at once.
            Me.treeView1.ExpandAll()
        Catch ex As Exception
            ErrorTrace("DataInspectionForm.UpdateColumnTreeView(), Error: {0}", ex)
        Finally
            Me.treeView1.EndUpdate()
        End Try
    End Sub


#End Region

End Class
