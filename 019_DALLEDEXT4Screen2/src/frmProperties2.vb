' Hosts a themed settings window around a tree-and-grid editor bound to
' SharedSettingsHost.Instance. In the grid, group headers stand for view configurations of three
' kinds: option sheet, portfolio and FastBoard. The custom draw handler paints a small "..."
' button on each view header. The click handler hit-tests that same rectangle, stores the clicked
' view in the Tag of each context menu item, enables the items by the view's position, and shows
' the menu. The menu handlers read those tags to move, remove or copy the view, then raise the
' host's change events so the editor rebuilds.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Controls
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports DALLEDEX.T4Screen2.Settings

''' <summary>
''' Implements IComboStyleEditor so callers can query the bounds of the open view menu through
''' DropDownRect.
''' </summary>
Friend Class frmProperties2
    Implements IComboStyleEditor

#Region "Initialization"
    ''' <summary>
    ''' Holds the editor's inner grid so the Handles clauses below can bind to it; it is assigned in
    ''' the constructor, so no grid events reach this form before then.
    ''' </summary>
    Private WithEvents moConfigurationGridsGrid As T4Grid.T4Grid

    ''' <summary>
    ''' Builds the designer controls, then sets localized captions, renderer and theme while layout
    ''' is suspended, so the controls are laid out only once.
    ''' </summary>
    Public Sub New()
        '
        ' Required for Windows Form Designer support
        '
        InitializeComponent()

        SuspendLayout()

        InitializeScreenText()
        ' Disables automatic scaling, so the form keeps the fixed pixel size that Display sets.
        AutoScaleMode = AutoScaleMode.None
        ActiveBordersDisabled = True

        ViewMenu.Renderer = StandardRenderer.DefaultRenderer()
        ' Assigning the WithEvents field here attaches every grid handler below to the editor's
        ' grid.
        moConfigurationGridsGrid = configEditorTree.GridControl
        ' Runs the Display branch of the settings handler once, so the form starts in the current
        ' theme without waiting for a settings change.
        OnCoreSettingsChanged(T4Screen2.Settings.DefaultSettings.SettingType.Display)

        ' ResumeLayout(False) ends the batch without forcing an immediate layout pass.
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' MyBase.OnLoad raises the Load event, so frmProperties2_Load has already initialized the
    ''' editor before the tool strip and filter icon are configured below.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        configEditorTree.ShowTools = True
        ' Renders the filter icon monochrome in the theme's font color, so it stays visible on the
        ' themed background.
        configEditorTree.FilterImage = APIPlus.Resources.GetMonocromeImage(PngResource.FilterPng, Theme.Instance.Styles.FlatStyleDisplay.FontColor, False)
    End Sub

    ''' <summary>
    ''' Moves focus back to the editor tree each time the window is activated, not only on first
    ''' show.
    ''' </summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        ActiveControl = configEditorTree
    End Sub

    ''' <summary>
    ''' SettingType is treated as a bit flag set; only changes that include the Display bit restyle
    ''' the form.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(SettingType As T4Screen2.Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)

        ' The bitwise And keeps only the Display bit, so a combined value such as Display plus
        ' another flag still matches, while a value without the Display bit leaves the styling
        ' unchanged.
        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Display) = T4Screen2.Settings.DefaultSettings.SettingType.Display Then
            ' Themes the grid with a fixed 9-point font before the form and tree colors are set.
            ThemeController.ApplyThemeToGrid(configEditorTree.GridControl, 9.0F)

            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            lblBottom.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            lblBottom.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            configEditorTree.TreeViewControl.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
            configEditorTree.TreeViewControl.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            ' The filter icon is drawn from the font color, so it has to be regenerated whenever
            ' the theme changes, or it keeps the old color.
            configEditorTree.FilterImage = APIPlus.Resources.GetMonocromeImage(PngResource.FilterPng, Theme.Instance.Styles.FlatStyleDisplay.FontColor, False)
        End If
    End Sub

    ''' <summary>
    ''' Captions are looked up per form type, so each key resolves in this form's resource scope.
    ''' </summary>
    Protected Sub InitializeScreenText()
        Text = ResourceManager.GetResourceString(GetType(frmProperties2), "Main Properties")
        bbApply.Text = ResourceManager.GetResourceString(GetType(frmProperties2), "Apply")
        bbCancel.Text = ResourceManager.GetResourceString(GetType(frmProperties2), "Close")
        bbOK.Text = ResourceManager.GetResourceString(GetType(frmProperties2), "OK")
    End Sub
#End Region

    ''' <summary>
    ''' Disables row selection before InitEditor fills the grid from the shared settings host; the
    ''' three empty strings are passed unchanged to the editor.
    ''' </summary>
    Private Sub frmProperties2_Load(sender As Object, e As EventArgs) Handles Me.Load
        configEditorTree.GridControl.SelectionMode = T4Grid.SelectionMode.Disabled
        configEditorTree.InitEditor(SharedSettingsHost.Instance, "", "", "")
    End Sub

#Region "Display Screen"
    ''' <summary>
    ''' Shows the form modeless at a fixed 500 by 570 size and always on top; any exception is
    ''' written to the trace as an error and not rethrown.
    ''' </summary>
    Public Sub Display()
        Try

            Size = New Size(500, 570)
            TopMost = True

            Show()
        Catch ex As Exception
            Trace.WriteLine("frmProperties2::Display Error: " & ex.ToString(), "Error")
        End Try
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub bbCancel_Click(sender As Object, e As EventArgs) Handles bbCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Blocks collapsing for group headers that are owned by one of the three view collection
    ''' types. Every other header keeps the grid's default collapse behavior.
    ''' </summary>
    Private Sub grdConfigGrid_GroupRowCollapsible(sender As Object, e As GroupRowCollapsibleEventArgs) Handles moConfigurationGridsGrid.GroupRowCollapsible
        If e.GroupRow IsNot Nothing Then
            ' Column 2 of a group row carries the ConfigParameter whose Owner identifies what the
            ' header represents; TryCast yields Nothing for any other content.
            Dim param = TryCast(e.GroupRow(2), ConfigParameter)
            If param IsNot Nothing Then
                If TypeOf param.Owner Is OptionSheet.Config.ViewConfigs Then e.CanCollapse = False
                If TypeOf param.Owner Is T4Screen2.Portfolio.Config.ViewConfigs Then e.CanCollapse = False
                If TypeOf param.Owner Is T4Screen2.FastBoard.Config.ViewConfigs Then e.CanCollapse = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Two independent passes. The first fully paints headers that belong to a single view and adds
    ''' the "..." button. The second reduces headers owned by a view collection to background and
    ''' borders only, which hides their text and expand glyph. Both passes set e.Handled, so the
    ''' grid skips its own painting for those headers.
    ''' </summary>
    Private Sub grdConfigGrid_CustomDrawGroupRow(sender As Object, e As CustomDrawGroupRowEventArgs) Handles moConfigurationGridsGrid.CustomDrawGroupRow
        Dim oOptionSheetViewConfig As OptionSheet.Config.ViewConfig = Nothing
        Dim oPortfolioViewConfig As T4Screen2.Portfolio.Config.ViewConfig = Nothing
        Dim oFastBoardViewConfig As T4Screen2.FastBoard.Config.ViewConfig = Nothing
        If e.GroupRow IsNot Nothing Then
            Dim oConfigParameter As ConfigParameter = TryCast(e.GroupRow(2), ConfigParameter)
            If oConfigParameter IsNot Nothing Then
                ' A view header's parameter is owned by a display wrapper; at most one of these
                ' three casts succeeds, and its View becomes the config checked below.
                Dim oOptionSheet As OptionSheet.Config.ViewConfigDisplayWrapper = TryCast(oConfigParameter.Owner, OptionSheet.Config.ViewConfigDisplayWrapper)
                Dim oPortfolio As T4Screen2.Portfolio.Config.ViewConfigDisplayWrapper = TryCast(oConfigParameter.Owner, T4Screen2.Portfolio.Config.ViewConfigDisplayWrapper)
                Dim oFastBoard As T4Screen2.FastBoard.Config.ViewConfigDisplayWrapper = TryCast(oConfigParameter.Owner, T4Screen2.FastBoard.Config.ViewConfigDisplayWrapper)
                If oOptionSheet IsNot Nothing Then oOptionSheetViewConfig = oOptionSheet.View
                If oPortfolio IsNot Nothing Then oPortfolioViewConfig = oPortfolio.View
                If oFastBoard IsNot Nothing Then oFastBoardViewConfig = oFastBoard.View
            End If
        End If
        If oOptionSheetViewConfig IsNot Nothing OrElse oPortfolioViewConfig IsNot Nothing OrElse oFastBoardViewConfig IsNot Nothing Then

            Dim oGrid As T4Grid.T4Grid = CType(sender, T4Grid.T4Grid)

            e.DrawGroupRowBackgroundAndBorders()
            e.DrawGroupRowText()
            e.DrawExpandCollapseGlyph()

            ' The button is 15 by 15, set 4 pixels in from the right edge and 1 pixel down; with a
            ' header ending at x = 300, it spans x 281 to 296. GroupHeaderRowClick rebuilds this
            ' exact rectangle for hit-testing, so the two must stay in step.
            Dim deleteButtonLocation As Rectangle = New Rectangle(e.BoundingRect.Right - 4 - 15, e.BoundingRect.Top + 1, 15, 15)

            Dim deleteButtonMode As ButtonMode = ButtonMode.Normal
            ' The cursor is converted to grid client coordinates, so hover follows the mouse's
            ' real position even when the repaint was not caused by mouse movement.
            Dim gridHitInfo As HitInfo = oGrid.ComputeHitInfo(oGrid.PointToClient(Cursor.Position))

            ' Hover is shown only when the cursor is in a header, on this same row, and inside the
            ' button.
            If gridHitInfo.InGroupHeader AndAlso e.GroupRow.Equals(gridHitInfo.Row) AndAlso deleteButtonLocation.Contains(gridHitInfo.Point) Then
                deleteButtonMode = ButtonMode.Hover
            End If

            ' The button is painted only while modMain.GlobalCore exists; the header's background,
            ' text and glyph are still drawn either way.
            If modMain.GlobalCore IsNot Nothing Then T4Grid.Controls.Drawing.PaintFlatButton(e.Graphics, deleteButtonLocation, oGrid.Font, "...", deleteButtonMode)

            e.Handled = True
        End If
        'If this is a Collapsible header, hide collapse button and disable painting
        If e.GroupRow IsNot Nothing Then
            Dim oConfigParameter As ConfigParameter = TryCast(e.GroupRow(2), ConfigParameter)
            If oConfigParameter IsNot Nothing Then
                If TypeOf oConfigParameter.Owner Is OptionSheet.Config.ViewConfigs OrElse
                   TypeOf oConfigParameter.Owner Is T4Screen2.Portfolio.Config.ViewConfigs OrElse
                   TypeOf oConfigParameter.Owner Is T4Screen2.FastBoard.Config.ViewConfigs Then

                    'Disable painting
                    Dim oGrid As T4Grid.T4Grid = CType(sender, T4Grid.T4Grid)
                    e.DrawGroupRowBackgroundAndBorders()
                    e.Handled = True
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks every header click as handled, so the grid's default header click action never runs. A
    ''' click on a view header's button opens the view menu. A click in the add area of a view
    ''' collection header appends a new option sheet view.
    ''' </summary>
    Private Sub grdConfigGrid_GroupHeaderRowClick(sender As Object, e As GroupHeaderRowClickEventArgs) Handles moConfigurationGridsGrid.GroupHeaderRowClick
        e.Handled = True

        Dim oOptionSheetViewConfig As OptionSheet.Config.ViewConfig = Nothing
        Dim oPortfolioViewConfig As T4Screen2.Portfolio.Config.ViewConfig = Nothing
        Dim oFastBoardViewConfig As T4Screen2.FastBoard.Config.ViewConfig = Nothing

        If e.GroupRow IsNot Nothing Then
            Dim oConfigParameter As ConfigParameter = TryCast(e.GroupRow(2), ConfigParameter)
            If oConfigParameter IsNot Nothing Then
                Dim oOptionSheet As OptionSheet.Config.ViewConfigDisplayWrapper = TryCast(oConfigParameter.Owner, OptionSheet.Config.ViewConfigDisplayWrapper)
                Dim oPortfolio As T4Screen2.Portfolio.Config.ViewConfigDisplayWrapper = TryCast(oConfigParameter.Owner, T4Screen2.Portfolio.Config.ViewConfigDisplayWrapper)
                Dim oFastBoard As T4Screen2.FastBoard.Config.ViewConfigDisplayWrapper = TryCast(oConfigParameter.Owner, T4Screen2.FastBoard.Config.ViewConfigDisplayWrapper)
                If oOptionSheet IsNot Nothing Then oOptionSheetViewConfig = oOptionSheet.View
                If oPortfolio IsNot Nothing Then oPortfolioViewConfig = oPortfolio.View
                If oFastBoard IsNot Nothing Then oFastBoardViewConfig = oFastBoard.View
            End If
        End If

        ' Each kind of view has its own block with the same steps, using its own collection in
        ' SharedSettingsHost.Instance.
        If oOptionSheetViewConfig IsNot Nothing Then
            Dim oGrid As T4Grid.T4Grid = CType(sender, T4Grid.T4Grid)
            Dim deleteButtonLocation As New Rectangle(e.BoundingRect.Right - 4 - 15, e.BoundingRect.Top + 1, 15, 15)
            Dim gridHitInfo As HitInfo = oGrid.ComputeHitInfo(oGrid.PointToClient(Cursor.Position))
            ' Acts only when the cursor is in a header, on the clicked row, and inside the 15 by
            ' 15 button; a click anywhere else on the header does nothing here.
            If gridHitInfo.InGroupHeader AndAlso e.GroupRow.Equals(gridHitInfo.Row) AndAlso deleteButtonLocation.Contains(gridHitInfo.Point) Then

                ' The view's position in its collection decides which menu items apply.
                Dim index As Integer = SharedSettingsHost.Instance.SheetViews.IndexOf(oOptionSheetViewConfig)

                ' Items that cannot apply get a Nothing tag and are disabled. With three views,
                ' clicking the first disables Move Up, clicking the last disables Move Down, and
                ' clicking the middle enables all four items.
                If index = 0 Then
                    MoveViewUpToolStripMenuItem.Tag = Nothing
                    MoveViewUpToolStripMenuItem.Enabled = False
                Else
                    MoveViewUpToolStripMenuItem.Tag = oOptionSheetViewConfig
                    MoveViewUpToolStripMenuItem.Enabled = True
                End If
                If index = SharedSettingsHost.Instance.SheetViews.Count - 1 Then
                    MoveViewDownToolStripMenuItem.Tag = Nothing
                    MoveViewDownToolStripMenuItem.Enabled = False
                Else
                    MoveViewDownToolStripMenuItem.Tag = oOptionSheetViewConfig
                    MoveViewDownToolStripMenuItem.Enabled = True
                End If

                ' Remove needs more than one view, so the collection can never be emptied from
                ' this menu.
                If SharedSettingsHost.Instance.SheetViews.Count > 1 Then
                    RemoveViewToolStripMenuItem.Tag = oOptionSheetViewConfig
                    RemoveViewToolStripMenuItem.Enabled = True
                Else
                    RemoveViewToolStripMenuItem.Tag = Nothing
                    RemoveViewToolStripMenuItem.Enabled = False
                End If

                If SharedSettingsHost.Instance.SheetViews.Count >= 1 Then
                    CreateCopyFromExistingViewToolStripMenuItem.Tag = oOptionSheetViewConfig

                    CreateCopyFromExistingViewToolStripMenuItem.Enabled = True
                Else
                    CreateCopyFromExistingViewToolStripMenuItem.Tag = Nothing

                    CreateCopyFromExistingViewToolStripMenuItem.Enabled = False
                End If

                ' Opens the menu at the button's bottom-left corner, converted to screen
                ' coordinates.
                ViewMenu.Show(oGrid.PointToScreen(New Point(deleteButtonLocation.Left, deleteButtonLocation.Bottom)))
                Tracing.InfoTrace("frmOptionSheet.ConfigGrid_GroupHeaderRowClick(), Context menu bounds: {0}", ViewMenu.Bounds)
            End If


        End If

        'T4Screen2 Portfolio code
        If oPortfolioViewConfig IsNot Nothing Then
            Dim oGrid As T4Grid.T4Grid = CType(sender, T4Grid.T4Grid)
            Dim deleteButtonLocation As New Rectangle(e.BoundingRect.Right - 4 - 15, e.BoundingRect.Top + 1, 15, 15)
            Dim gridHitInfo As HitInfo = oGrid.ComputeHitInfo(oGrid.PointToClient(Cursor.Position))
            ' Same hit-test and menu setup as the option sheet block, using the portfolio view
            ' collection.
            If gridHitInfo.InGroupHeader AndAlso e.GroupRow.Equals(gridHitInfo.Row) AndAlso deleteButtonLocation.Contains(gridHitInfo.Point) Then

                Dim index As Integer = SharedSettingsHost.Instance.PortfolioViews.IndexOf(oPortfolioViewConfig)

                If index = 0 Then
                    MoveViewUpToolStripMenuItem.Tag = Nothing
                    MoveViewUpToolStripMenuItem.Enabled = False
                Else
                    MoveViewUpToolStripMenuItem.Tag = oPortfolioViewConfig
                    MoveViewUpToolStripMenuItem.Enabled = True
                End If
                If index = SharedSettingsHost.Instance.PortfolioViews.Count - 1 Then
                    MoveViewDownToolStripMenuItem.Tag = Nothing
                    MoveViewDownToolStripMenuItem.Enabled = False
                Else
                    MoveViewDownToolStripMenuItem.Tag = oPortfolioViewConfig
                    MoveViewDownToolStripMenuItem.Enabled = True
                End If
                If SharedSettingsHost.Instance.PortfolioViews.Count > 1 Then
                    RemoveViewToolStripMenuItem.Tag = oPortfolioViewConfig
                    RemoveViewToolStripMenuItem.Enabled = True
                Else
                    RemoveViewToolStripMenuItem.Tag = Nothing
                    RemoveViewToolStripMenuItem.Enabled = False
                End If
                If SharedSettingsHost.Instance.PortfolioViews.Count >= 1 Then
                    CreateCopyFromExistingViewToolStripMenuItem.Tag = oPortfolioViewConfig

                    CreateCopyFromExistingViewToolStripMenuItem.Enabled = True
                Else
                    CreateCopyFromExistingViewToolStripMenuItem.Tag = Nothing

                    CreateCopyFromExistingViewToolStripMenuItem.Enabled = False
                End If
                ViewMenu.Show(oGrid.PointToScreen(New Point(deleteButtonLocation.Left, deleteButtonLocation.Bottom)))
                Tracing.InfoTrace("Portfolio.ConfigGrid_GroupHeaderRowClick(), Context menu bounds: {0}", ViewMenu.Bounds)
            End If
        End If

        'T4Screen2 FastBoard code
        If oFastBoardViewConfig IsNot Nothing Then
            Dim oGrid As T4Grid.T4Grid = CType(sender, T4Grid.T4Grid)
            Dim deleteButtonLocation As New Rectangle(e.BoundingRect.Right - 4 - 15, e.BoundingRect.Top + 1, 15, 15)
            Dim gridHitInfo As HitInfo = oGrid.ComputeHitInfo(oGrid.PointToClient(Cursor.Position))
            ' Same hit-test and menu setup again, using the FastBoard view collection.
            If gridHitInfo.InGroupHeader AndAlso e.GroupRow.Equals(gridHitInfo.Row) AndAlso deleteButtonLocation.Contains(gridHitInfo.Point) Then

                Dim index As Integer = SharedSettingsHost.Instance.FASTViews.IndexOf(oFastBoardViewConfig)

                If index = 0 Then
                    MoveViewUpToolStripMenuItem.Tag = Nothing
                    MoveViewUpToolStripMenuItem.Enabled = False
                Else
                    MoveViewUpToolStripMenuItem.Tag = oFastBoardViewConfig
                    MoveViewUpToolStripMenuItem.Enabled = True
                End If
                If index = SharedSettingsHost.Instance.FASTViews.Count - 1 Then
                    MoveViewDownToolStripMenuItem.Tag = Nothing
                    MoveViewDownToolStripMenuItem.Enabled = False
                Else
                    MoveViewDownToolStripMenuItem.Tag = oFastBoardViewConfig
                    MoveViewDownToolStripMenuItem.Enabled = True
                End If
                If SharedSettingsHost.Instance.FASTViews.Count > 1 Then
                    RemoveViewToolStripMenuItem.Tag = oFastBoardViewConfig
                    RemoveViewToolStripMenuItem.Enabled = True
                Else
                    RemoveViewToolStripMenuItem.Tag = Nothing
                    RemoveViewToolStripMenuItem.Enabled = False
                End If
                If SharedSettingsHost.Instance.FASTViews.Count >= 1 Then
                    CreateCopyFromExistingViewToolStripMenuItem.Tag = oFastBoardViewConfig

                    CreateCopyFromExistingViewToolStripMenuItem.Enabled = True
                Else
                    CreateCopyFromExistingViewToolStripMenuItem.Tag = Nothing

                    CreateCopyFromExistingViewToolStripMenuItem.Enabled = False
                End If
                ViewMenu.Show(oGrid.PointToScreen(New Point(deleteButtonLocation.Left, deleteButtonLocation.Bottom)))
                Tracing.InfoTrace("FastBoard.ConfigGrid_GroupHeaderRowClick(), Context menu bounds: {0}", ViewMenu.Bounds)
            End If
        End If

        'If this is the Config header row
        If e.GroupRow IsNot Nothing Then
            Dim oParam As ConfigParameter = TryCast(e.GroupRow(2), ConfigParameter)
            If oParam IsNot Nothing Then
                ' Only an option sheet collection header gets the add action; portfolio and
                ' FastBoard collection headers do nothing on click.
                If TypeOf oParam.Owner Is OptionSheet.Config.ViewConfigs Then
                    Dim oGrid As T4Grid.T4Grid = CType(sender, T4Grid.T4Grid)
                    ' The add area is 85 by 15 at the right of the header; with a header ending at
                    ' x = 300, it spans x 211 to 296, which also covers the 15-pixel button
                    ' position.
                    Dim liveButtonLocation As New Rectangle(e.BoundingRect.Right - 4 - 85, e.BoundingRect.Top + 1, 85, 15)
                    Dim gridHitInfo As HitInfo = oGrid.ComputeHitInfo(oGrid.PointToClient(Cursor.Position))
                    If gridHitInfo.InGroupHeader AndAlso e.GroupRow.Equals(gridHitInfo.Row) AndAlso liveButtonLocation.Contains(gridHitInfo.Point) Then
                        ' Appends a view under the placeholder name "(view name)";
                        ' RaiseConfigChanged then lets listeners such as the editor pick up the
                        ' new entry.
                        SharedSettingsHost.Instance.SheetViews.Add(New T4Screen2.OptionSheet.Config.ViewConfig("(view name)"))
                        SharedSettingsHost.Instance.RaiseConfigChanged()
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reports the menu's screen bounds while it is visible, so the IComboStyleEditor caller can
    ''' treat clicks inside the menu as part of this editor.
    ''' </summary>
    Private ReadOnly Property DropDownRect As Rectangle Implements IComboStyleEditor.DropDownRect
        Get
            If ViewMenu.Visible Then
                Return ViewMenu.Bounds
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handles Move Up. Each view kind is read from the Tag of the menu item named in its cast, and
    ''' any non-Nothing match is moved one place up in its collection. ConfigChanged is raised after
    ''' each move so the editor rebuilds.
    ''' </summary>
    Private Sub MoveLegUpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveViewUpToolStripMenuItem.Click
        Dim optionSheetView As OptionSheet.Config.ViewConfig = TryCast(RemoveViewToolStripMenuItem.Tag, OptionSheet.Config.ViewConfig)
        Dim PortfolioView As T4Screen2.Portfolio.Config.ViewConfig = TryCast(RemoveViewToolStripMenuItem.Tag, T4Screen2.Portfolio.Config.ViewConfig)
        Dim FastBoardView As T4Screen2.FastBoard.Config.ViewConfig = TryCast(CreateCopyFromExistingViewToolStripMenuItem.Tag, T4Screen2.FastBoard.Config.ViewConfig)
        If optionSheetView IsNot Nothing Then
            SharedSettingsHost.Instance.SheetViews.MoveUp(optionSheetView)
            SharedSettingsHost.Instance.RaiseConfigChanged()
        End If

        If PortfolioView IsNot Nothing Then
            SharedSettingsHost.Instance.PortfolioViews.MoveUp(PortfolioView)
            SharedSettingsHost.Instance.RaiseConfigChanged()
        End If

        If FastBoardView IsNot Nothing Then
            SharedSettingsHost.Instance.FASTViews.MoveUp(FastBoardView)
            SharedSettingsHost.Instance.RaiseConfigChanged()
        End If

    End Sub

    ''' <summary>
    ''' Handles Move Down the same way, moving the matched view one place later in its collection.
    ''' </summary>
    Private Sub MoveLegDownToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoveViewDownToolStripMenuItem.Click
        Dim optionSheetView As OptionSheet.Config.ViewConfig = TryCast(RemoveViewToolStripMenuItem.Tag, OptionSheet.Config.ViewConfig)
        Dim PortfolioView As T4Screen2.Portfolio.Config.ViewConfig = TryCast(RemoveViewToolStripMenuItem.Tag, T4Screen2.Portfolio.Config.ViewConfig)
        Dim FastBoardView As T4Screen2.FastBoard.Config.ViewConfig = TryCast(CreateCopyFromExistingViewToolStripMenuItem.Tag, T4Screen2.FastBoard.Config.ViewConfig)
        If optionSheetView IsNot Nothing Then
            SharedSettingsHost.Instance.SheetViews.MoveDown(optionSheetView)
            SharedSettingsHost.Instance.RaiseConfigChanged()
        End If

        If PortfolioView IsNot Nothing Then
            SharedSettingsHost.Instance.PortfolioViews.MoveDown(PortfolioView)
            SharedSettingsHost.Instance.RaiseConfigChanged()
        End If

        If FastBoardView IsNot Nothing Then
            SharedSettingsHost.Instance.FASTViews.MoveDown(FastBoardView)
            SharedSettingsHost.Instance.RaiseConfigChanged()
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation, showing the view's name or the localized "View" fallback. It then
    ''' removes the tagged view from its collection, but only while that collection holds more than
    ''' one view. After each removal it raises ConfigChanged and a category-specific
    ''' SharedSettingsChanged event.
    ''' </summary>
    Private Sub RemoveViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveViewToolStripMenuItem.Click
        Dim optionSheetView As OptionSheet.Config.ViewConfig = TryCast(RemoveViewToolStripMenuItem.Tag, OptionSheet.Config.ViewConfig)
        Dim PortfolioView As T4Screen2.Portfolio.Config.ViewConfig = TryCast(RemoveViewToolStripMenuItem.Tag, T4Screen2.Portfolio.Config.ViewConfig)
        Dim FastBoardView As T4Screen2.FastBoard.Config.ViewConfig = TryCast(CreateCopyFromExistingViewToolStripMenuItem.Tag, T4Screen2.FastBoard.Config.ViewConfig)
        Dim viewName As String = ResourceManager.GetResourceString(GetType(frmProperties2), String.Format("View"))
        If optionSheetView IsNot Nothing Then viewName = optionSheetView.ViewName
        If PortfolioView IsNot Nothing Then viewName = PortfolioView.ViewName
        If FastBoardView IsNot Nothing Then viewName = FastBoardView.ViewName
        Dim sMsgText As String = ResourceManager.GetResourceString(GetType(frmProperties2), String.Format("Remove?"))
        ' The four False arguments and the -1 are passed to Dialogs.Confirm unchanged; only its
        ' Boolean result is used here.
        Dim results As Boolean = Dialogs.Confirm(Me, sMsgText, viewName, False, False, False, False, -1)

        'Optionsheet view
        If results Then
            If optionSheetView IsNot Nothing AndAlso SharedSettingsHost.Instance.SheetViews.Count > 1 Then
                ' The ObjectId is read before Remove, so the SharedSettingsChanged event can still
                ' name the view that was taken out.
                Dim viewId As String = optionSheetView.ObjectId
                SharedSettingsHost.Instance.SheetViews.Remove(optionSheetView)
                SharedSettingsHost.Instance.RaiseConfigChanged()
                ' The category tells listeners which collection changed, and the id tells them
                ' which view is gone.
                Dim args As New SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.SheetViews, viewId)
                SharedSettingsHost.Instance.RaiseSharedSettingsChanged(args)
            End If

            'Portfolio view
            If PortfolioView IsNot Nothing AndAlso SharedSettingsHost.Instance.PortfolioViews.Count > 1 Then
                Dim viewId As String = PortfolioView.ObjectId
                SharedSettingsHost.Instance.PortfolioViews.Remove(PortfolioView)
                SharedSettingsHost.Instance.RaiseConfigChanged()
                Dim args As New SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.PortfolioViews, viewId)
                SharedSettingsHost.Instance.RaiseSharedSettingsChanged(args)
            End If
        End If

        'FastBoard view
        If results Then
            ' Same count guard as above: the last remaining FastBoard view is never removed.
            If FastBoardView IsNot Nothing AndAlso SharedSettingsHost.Instance.FASTViews.Count > 1 Then
                Dim viewId As String = FastBoardView.ObjectId
                SharedSettingsHost.Instance.FASTViews.Remove(FastBoardView)
                SharedSettingsHost.Instance.RaiseConfigChanged()
                Dim args As New SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.FastBoardViews, viewId)
                SharedSettingsHost.Instance.RaiseSharedSettingsChanged(args)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Duplicates the tagged view. A new view with the placeholder name is created, the source's
    ''' CopyTo fills it, and it is appended at the end of its collection. ConfigChanged is raised
    ''' after each append so the editor shows the copy.
    ''' </summary>
    Private Sub CreateCopyFromExistingViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateCopyFromExistingViewToolStripMenuItem.Click
        Dim optionSheetView As OptionSheet.Config.ViewConfig = TryCast(CreateCopyFromExistingViewToolStripMenuItem.Tag, OptionSheet.Config.ViewConfig)
        Dim PortfolioView As T4Screen2.Portfolio.Config.ViewConfig = TryCast(CreateCopyFromExistingViewToolStripMenuItem.Tag, T4Screen2.Portfolio.Config.ViewConfig)
        Dim FastBoardView As T4Screen2.FastBoard.Config.ViewConfig = TryCast(CreateCopyFromExistingViewToolStripMenuItem.Tag, T4Screen2.FastBoard.Config.ViewConfig)

        If optionSheetView IsNot Nothing Then
            If SharedSettingsHost.Instance.SheetViews.Count >= 1 Then
                Dim nCount As Integer = SharedSettingsHost.Instance.SheetViews.Count
                Dim oldView As New OptionSheet.Config.ViewConfig("(view name)")
                ' Data flows from optionSheetView into the new object, so the source view stays in
                ' place unchanged by this handler.
                optionSheetView.CopyTo(oldView)

                If oldView IsNot Nothing Then
                    SharedSettingsHost.Instance.SheetViews.Add(oldView)
                    SharedSettingsHost.Instance.RaiseConfigChanged()
                End If
            End If
        End If

        If PortfolioView IsNot Nothing Then
            If SharedSettingsHost.Instance.PortfolioViews.Count >= 1 Then
                ' Same copy-and-append step for the portfolio view collection.
                Dim oldView As New T4Screen2.Portfolio.Config.ViewConfig("(view name)")
                PortfolioView.CopyTo(oldView)
                If oldView IsNot Nothing Then
                    SharedSettingsHost.Instance.PortfolioViews.Add(oldView)
                    SharedSettingsHost.Instance.RaiseConfigChanged()
                End If
            End If
        End If

        If FastBoardView IsNot Nothing Then
            If SharedSettingsHost.Instance.FASTViews.Count >= 1 Then
                ' Same copy-and-append step for the FastBoard view collection.
                Dim oldView As New T4Screen2.FastBoard.Config.ViewConfig("(view name)")
                FastBoardView.CopyTo(oldView)
                If oldView IsNot Nothing Then
                    SharedSettingsHost.Instance.FASTViews.Add(oldView)
                    SharedSettingsHost.Instance.RaiseConfigChanged()
                End If
            End If
        End If

    End Sub

#End Region

End Class
