' Shows a configuration grid in a borderless, topmost properties window, where a
' ConfigurationGridController does the filtering and a tab strip (ddTabs) and search tools
' (ceTools) drive it. Both constructors build the controller over grdConfigGrid. The
' three-argument constructor chooses between a fixed object filter, which hides the tabs and
' tools, and tab navigation with an optional starting category. OnLoad builds the tabs once from
' the controller's visible categories. After that, tab checks, search text and category-change
' events pass between the strip and the controller, while hovering the grid shows help text in
' lblBottom.
Imports System.Drawing
Imports System.Windows.Forms
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus


Partial Class frmChartProperties
    Implements T4Grid.UserEdit.IComboStyleEditor

    ''' <summary>
    ''' Declared WithEvents so that mPropertyGridController_CategoryChanged is wired up. Each
    ''' constructor creates it after InitializeComponent, because it needs grdConfigGrid to exist.
    ''' </summary>
    Private WithEvents mPropertyGridController As ConfigurationGridController
    ''' <summary>
    ''' Set only when no object filter is given. If it stays empty, OnLoad selects the first
    ''' category.
    ''' </summary>
    Private mInitialCategory As String = String.Empty

    Public Sub New(ByVal poConfigHost As IConfigHost)
        ' Call InitializeComponent inside New method
        Me.InitializeComponent()
        Me.InitializeScreenText()
        'setup the window
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        ControlBox = False
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        TopMost = True
        Me.Text = ""
        ' Add any initialization after the InitializeComponent() call.
        Me.ForceCustomTitleBar = True
        Me.ActiveBordersDisabled = True

        ' Must follow InitializeComponent, since grdConfigGrid is created there.
        Me.mPropertyGridController = New ConfigurationGridController(poConfigHost, Me.grdConfigGrid)
        ceTools.Visible = True
        Me.Size = New Size(314, 452)

        Me.SetColors()
    End Sub

    Public Sub New(ByVal poConfigHost As IConfigHost, ByVal psObjFilter As String, ByVal psInitialCategory As String)
        ' Call InitializeComponent inside New method
        Me.InitializeComponent()
        Me.InitializeScreenText()
        'setup the window
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        ControlBox = False
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        TopMost = True
        Me.Text = ""
        ' Add any initialization after the InitializeComponent() call.
        Me.ForceCustomTitleBar = True
        Me.ActiveBordersDisabled = True

        Me.mPropertyGridController = New ConfigurationGridController(poConfigHost, Me.grdConfigGrid)
        ' A non-empty filter restricts the grid and hides both the tab strip and the search tools.
        ' In that case mInitialCategory stays empty and psInitialCategory is ignored.
        If psObjFilter <> String.Empty Then
            Me.mPropertyGridController.Filter = psObjFilter
            ceTools.Visible = False
            ddTabs.Visible = False
        Else
            ceTools.Visible = True
            mInitialCategory = psInitialCategory
            ddTabs.Visible = True

        End If
        Me.Size = New Size(314, 452)

        Me.SetColors()
    End Sub
    ''' <summary>
    ''' Guards OnLoad so that the tabs are built and a category is selected only on the first load.
    ''' </summary>
    Private mbInitialized As Boolean = False


    Private Sub SetColors()
        'Set background color
        Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        Me.lblBottom.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        Me.lblBottom.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor

        ThemeController.ApplyThemeToGrid(Me.grdConfigGrid)
    End Sub

    Private Sub ddTabs_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
        TabChanged(poDropDownItem)
    End Sub

    Private Sub TabChanged(ByVal poDropDownItem As DropDownItem)
        ' CreateTabs stores each tab's CategoryID in its Name, so checking a tab narrows the grid
        ' to that category.
        mPropertyGridController.CategoryFilter = poDropDownItem.Name
    End Sub

    Private Sub CreateTabs()
        Try
            ' One tab is made per visible category. Name and ParentListName both carry the
            ' category id, so SelectItem and the ddTabs indexer can find a tab by that id.
            Dim lConfigs = mPropertyGridController.GetVisibleCategories()

            Dim llTabs As New List(Of DropDownItem)
            For Each lConfig In lConfigs
                Dim lTab As New DropDownItem
                lTab.Name = lConfig.CategoryID
                lTab.TextUnChecked = lConfig.Description
                lTab.TextChecked = lConfig.Description
                lTab.Tag = Nothing
                lTab.ParentListName = lConfig.CategoryID
                lTab.ToolTip = lConfig.Description
                lTab.Width = 75
                llTabs.Add(lTab)

            Next

            ddTabs.SetTabs(llTabs)
        Catch ex As Exception
            ' Errors are only traced, which leaves the strip as it was.
            Trace.WriteLine("frmChartProperties::CreateTabs Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub bbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Try
            If Not Me.mbInitialized Then
                Me.ceTools.FilterImage = Resources.GetMonocromeImage(PngResource.Icons_48_over4, Theme.Instance.Styles.FlatStyleDisplay.FontColor, False)
                Me.CreateTabs()
                ' When a starting category was given, the first category is selected before it and
                ' the requested one is selected afterwards. Both calls pass True.
                If mInitialCategory <> String.Empty Then

                    'load a filter
                    If Me.mPropertyGridController.Categories.Length > 0 Then
                        ddTabs.SelectItem(Me.mPropertyGridController.Categories(0).CategoryID, True)
                    End If
                    ddTabs.SelectItem(mInitialCategory, True)
                Else
                    If Me.mPropertyGridController.Categories.Length > 0 Then
                        ddTabs.SelectItem(Me.mPropertyGridController.Categories(0).CategoryID, True)
                    End If

                End If

                Me.mbInitialized = True
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("frmChartProperties.frmChartProperties_Activated(), Error: {0}", ex), "Error")
        End Try
    End Sub

    Protected Sub InitializeScreenText()

    End Sub

    Private Sub mPropertyGridController_CategoryChanged(ByVal sender As Object, ByVal e As ConfigurationGridController.CategoryChangedEventArgs) Handles mPropertyGridController.CategoryChanged
        ' The tab is looked up by the old category id. It is then renamed to the new id, so later
        ' lookups and CategoryFilter use the replacement category.
        Dim loTab = Me.ddTabs(e.OldCategory.CategoryID)

        If loTab IsNot Nothing Then
            loTab.Name = e.NewCategory.CategoryID
            loTab.TextUnChecked = e.NewCategory.Description
            loTab.TextChecked = e.NewCategory.Description
            Me.ddTabs.Refresh()
        End If
    End Sub


    Private Sub grdConfigGrid_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles grdConfigGrid.MouseMove

        Dim loHitInfo As T4Grid.HitInfo = grdConfigGrid.ComputeHitInfo(e.Location)
        ' On a data cell, the row's item at index 2 is read as a ConfigParameter and its
        ' ParamDescription is shown. Group headers are handled separately below.
        If loHitInfo.Column IsNot Nothing AndAlso loHitInfo.Row IsNot Nothing AndAlso loHitInfo.InGroupHeader = False Then

            Dim loParam = TryCast(loHitInfo.Row(2), T4Grid.Configuration.ConfigParameter)
            If loParam IsNot Nothing Then
                lblBottom.Text = loParam.ParamDescription
                Exit Sub

            End If
        ElseIf loHitInfo.Row IsNot Nothing AndAlso loHitInfo.InGroupHeader Then
            'Hit on a group header
            If e.X > grdConfigGrid.Width - 4 - 16 Then
                'hover over save
                Dim loParam = TryCast(loHitInfo.Row(2), T4Grid.Configuration.ConfigParameter)
                If loParam IsNot Nothing Then
                    Dim loConfig = loParam.OwnerConfig
                    If loConfig IsNot Nothing AndAlso loConfig.UserDefaults Then

                        lblBottom.Text = "Save as default settings."
                        Exit Sub

                    End If
                End If
            End If
        End If
        ' Reached by every position that did not exit early above, so stale help text is cleared.
        lblBottom.Text = ""
    End Sub

    Private Sub grdConfigGrid_MouseLeave(sender As Object, e As System.EventArgs) Handles grdConfigGrid.MouseLeave
        lblBottom.Text = String.Empty
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim loColor As Color = Color.Empty
        ' The border is drawn only when GlobalCore is set. Its colour depends on whether this form
        ' is the active one.
        If GlobalCore IsNot Nothing Then
            If Me Is Form.ActiveForm Then
                loColor = Theme.Instance.Styles.FormActiveDisplay.BorderColor
            Else
                loColor = Theme.Instance.Styles.FormDisplay.BorderColor

            End If

            Using pen As New Pen(loColor)
                ' Width and height are reduced by 1 because DrawRectangle covers one pixel more
                ' than the given size. Without this, the right and bottom edges would fall outside
                ' the client area.
                e.Graphics.DrawRectangle(pen, New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1))
            End Using
        End If

    End Sub

    Protected Overrides Sub OnActivated(e As System.EventArgs)
        MyBase.OnActivated(e)
        ' Forces OnPaint to redraw the border in the colour for the new active state. OnDeactivate
        ' does the same.
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnDeactivate(e As System.EventArgs)
        MyBase.OnDeactivate(e)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Passes through the grid's active editor when that editor is combo-style. Otherwise it
    ''' returns a default Rectangle.
    ''' </summary>
    Public ReadOnly Property DropDownRect As System.Drawing.Rectangle Implements T4Grid.UserEdit.IComboStyleEditor.DropDownRect
        Get
            Dim ret As Rectangle
            If TypeOf Me.grdConfigGrid.ActiveEditor Is T4Grid.UserEdit.IComboStyleEditor Then
                Dim loComboEd As T4Grid.UserEdit.IComboStyleEditor = CType(grdConfigGrid.ActiveEditor, T4Grid.UserEdit.IComboStyleEditor)
                Dim loResult = loComboEd.DropDownRect
                ret = loResult
            Else

            End If
            Return ret
        End Get
    End Property

    Private Sub ConfigEditorTools1_SearchTextChanged(ByVal sender As Object, ByVal e As T4Grid.Configuration.ConfigEditorTools.SearchEventArgs) Handles ceTools.SearchTextChanged
        ' The search text goes straight to the controller, which applies it to the grid.
        Me.mPropertyGridController.SearchText = e.SearchText

    End Sub
End Class
