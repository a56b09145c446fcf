Imports DALLEDEX.T4Spreader
Imports DALLEDEX.T4Spreader.Defintion

''' <summary>
''' The Spreader Manager: the spreader's strategy definitions (T4Spreader's Spreader, started at login), one
''' row each with its legs and formula, kept current through Spreader.DefinitionsUpdated. The
''' selected definition's market creation parameters show in the property grid below; Delete
''' removes it from the spreader.
''' </summary>
Public Class frmSpreaderManager
    Inherits frmCore

    ''' <summary>
    ''' The list, property grid and button are built in code here rather than by a designer, and the
    ''' constructor lays them out.
    ''' </summary>
    Private ReadOnly lvDefinitions As New ListView
    Private ReadOnly pgDefinition As New PropertyGrid
    Private ReadOnly bbDelete As New Button

    Public Sub New()
        ' Default startup parameters for the Spreader Manager window are built here, then passed
        ' to the main constructor.
        Me.New(New WindowStartupParams(T4ClientWindow.SpreaderManager))
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.SpreaderManager, IcoResource.OptionStrategy)
        SuspendLayout()
        Text = GetResourceString(Me.GetType, "Spreader Manager")
        Name = "frmSpreaderManager"
        ClientSize = New Size(560, 380)

        lvDefinitions.Dock = DockStyle.Fill
        lvDefinitions.View = View.Details
        lvDefinitions.FullRowSelect = True
        ' HideSelection False keeps the selected row visible while focus is in the property grid.
        lvDefinitions.HideSelection = False
        ' Single selection lets every handler read only SelectedItems(0).
        lvDefinitions.MultiSelect = False
        lvDefinitions.Columns.Add(GetResourceString(Me.GetType, "Strategy"), 160)
        lvDefinitions.Columns.Add(GetResourceString(Me.GetType, "Group"), 90)
        lvDefinitions.Columns.Add(GetResourceString(Me.GetType, "Legs"), 50)
        lvDefinitions.Columns.Add(GetResourceString(Me.GetType, "Formula"), 200)
        AddHandler lvDefinitions.SelectedIndexChanged, AddressOf lvDefinitions_SelectedIndexChanged

        pgDefinition.Dock = DockStyle.Bottom
        pgDefinition.Height = 150
        pgDefinition.ToolbarVisible = False

        bbDelete.Text = GetResourceString(Me.GetType, "Delete")
        bbDelete.Dock = DockStyle.Bottom
        ' The button stays disabled until a row is selected; FillDefinitions and the selection
        ' handler both keep it in step with the selection.
        bbDelete.Enabled = False
        AddHandler bbDelete.Click, AddressOf bbDelete_Click

        ' Docking is applied from the last control added to the first: the button takes the very
        ' bottom, the property grid sits above it, and the list fills what is left, so this order
        ' of adds gives that layout.
        Controls.Add(lvDefinitions)
        Controls.Add(pgDefinition)
        Controls.Add(bbDelete)
        ResumeLayout(False)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        LoadSettings(StartupParams.Settings)
        ' The window subscribes before its first fill, so an update that arrives while the list is
        ' being filled still triggers another refill.
        AddHandler Spreader.DefinitionsUpdated, AddressOf Spreader_DefinitionsUpdated
        FillDefinitions()
        If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' The spreader outlives this window; without this removal it would keep calling a closed
        ' form.
        RemoveHandler Spreader.DefinitionsUpdated, AddressOf Spreader_DefinitionsUpdated
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub Spreader_DefinitionsUpdated(ByVal sender As Object, ByVal e As DefinitionsUpdatedEventArgs)
        ' An update can arrive after the window is disposed, and it is then ignored.
        If IsDisposed Then Return
        If InvokeRequired Then
            ' BeginInvoke lets the thread that raised the event carry on without waiting for the
            ' list to be rebuilt.
            BeginInvoke(New MethodInvoker(AddressOf FillDefinitions))
        Else
            FillDefinitions()
        End If
    End Sub

    ''' <summary>Lists every definition the spreader holds, keeping the selected one selected.</summary>
    Private Sub FillDefinitions()
        ' Items are rebuilt from scratch, so the selection is remembered by its SyntheticID, or ""
        ' when nothing is selected, and is restored on the row with the same ID.
        Dim lsSelected As String = If(lvDefinitions.SelectedItems.Count > 0, lvDefinitions.SelectedItems(0).Name, "")
        lvDefinitions.BeginUpdate()
        lvDefinitions.Items.Clear()
        For Each loDefinition As SpreadDefinition In Spreader.SpreadDefinitions
            Dim loItem As New ListViewItem(loDefinition.ObjectName)
            loItem.Name = loDefinition.SyntheticID
            ' The Tag holds the definition itself, which both the property grid and Delete read.
            loItem.Tag = loDefinition
            loItem.SubItems.Add(loDefinition.SpreadGroup)
            loItem.SubItems.Add(loDefinition.Legs.Count.ToString)
            loItem.SubItems.Add(loDefinition.StrategyFormula)
            lvDefinitions.Items.Add(loItem)
            If loItem.Name = lsSelected Then loItem.Selected = True
        Next
        lvDefinitions.EndUpdate()
        ' When the selected definition no longer exists, for example after it was deleted, the
        ' grid is cleared and Delete is disabled.
        If lvDefinitions.SelectedItems.Count = 0 Then pgDefinition.SelectedObject = Nothing
        bbDelete.Enabled = lvDefinitions.SelectedItems.Count > 0
    End Sub

    Private Sub lvDefinitions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If lvDefinitions.SelectedItems.Count = 0 Then
            pgDefinition.SelectedObject = Nothing
        Else
            ' Each selection wraps the definition anew, so the grid shows that definition's market
            ' creation parameters.
            pgDefinition.SelectedObject = New MarketCreationParamWrapper(CType(lvDefinitions.SelectedItems(0).Tag, SpreadDefinition))
        End If
        bbDelete.Enabled = lvDefinitions.SelectedItems.Count > 0
    End Sub

    Private Sub bbDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        If lvDefinitions.SelectedItems.Count = 0 Then Return
        Dim loDefinition As SpreadDefinition = CType(lvDefinitions.SelectedItems(0).Tag, SpreadDefinition)
        ' A strategy that still has working orders is not deleted; a tip says why for 3000 ms.
        If Spreader.SpreadHasWorkingOrders(loDefinition) Then
            APIPlus.Dialogs.Tip(Me, GetResourceString(Me.GetType, "The strategy has working orders."), 3000)
            Return
        End If
        Spreader.DeleteSpread(loDefinition)
        ' The list is refilled at once rather than waiting for DefinitionsUpdated.
        FillDefinitions()
    End Sub

End Class
