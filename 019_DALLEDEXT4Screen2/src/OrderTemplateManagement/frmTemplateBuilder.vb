' Lets the user add, delete and edit order templates as working copies in a combo box, then commit
' them to OrderTemplateManager. Display reuses one form instance, places it below a popup button
' and calls Initialize. Initialize selects a template in the combo, rebuilds the grid controller
' for that template type and its header, and loads the template into the configuration editor. New
' and Delete change only the combo. Apply validates the combo items, removes from the manager any
' template no longer in the combo, AddUpdates the rest, and passes the selected template's
' UniqueID to the caller's callback.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.T4Screen2.OrderTemplateManagement.GridControllers

Namespace OrderTemplateManagement
Partial Public Class frmTemplateBuilder

#Region " Member Variables "

    ''' <summary>
    ''' Market passed to every grid controller's Init, so price-level rows are built against this
    ''' market.
    ''' </summary>
    Private moOwnerMarket As Market = Nothing
    Private mfrmTemplateBuilder As frmTemplateBuilder
    Private eSupportedOrderLinks() As Object = {OrderLink.None, OrderLink.LOOCO, OrderLink.OCO}
    ''' <summary>
    ''' Callback invoked by Apply with the UniqueID of the template selected when the form is
    ''' committed.
    ''' </summary>
    Private mactionTemplateSelected As Action(Of String)

    ' Order Templates
    Private moTemplate As OrderSubmissionTemplateBase = Nothing
    ''' <summary>
    ''' Feeds moConfigEditor. Its ConfigurationChanged and TemplatePostConfig events make the grid
    ''' controller redraw, so edits in the parameter grid show up in the price-level grid.
    ''' </summary>
    Private WithEvents moConfigHost As New TemplateConfigHost

    ' create new order template
    Private WithEvents mfrmAddTemplate As frmAddTemplate = Nothing
    Private mblnIgnore As Boolean = False

#End Region

#Region " Constructor / Destructor "

    ''' <summary>
    ''' The constructor is Private, so instances come only from GetInstance, which Display calls.
    ''' The combo is filled from the manager here, and only here, so later Display calls on a reused
    ''' instance keep the combo's existing working copies.
    ''' </summary>
    Private Sub New(ownermarket As Market, templateselected As Action(Of String))
        moOwnerMarket = ownermarket
        mactionTemplateSelected = templateselected

        InitializeComponent()
        InitializeScreenText()
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Me.StartPosition = FormStartPosition.CenterScreen

        Me.bbNew.BackgroundImageLayout = ImageLayout.Stretch
        Me.bbDelete.BackgroundImageLayout = ImageLayout.Stretch
        Me.bbNew.ImageResource = PngResource.Plus
        Me.bbDelete.ImageResource = PngResource.Delete

        Me.RefreshOrderTemplates()

        ' The theme is applied only when GlobalCore exists. At this point no grid controller
        ' exists yet, and OnThemeChanged checks for Nothing before styling its header.
        If Not (GlobalCore Is Nothing) Then OnThemeChanged(Theme.Instance, System.EventArgs.Empty)
        ' Registers the config host as the editor's single source. moConfigHost.Init later tells
        ' it which template to show.
        moConfigEditor.InitEditor("", "", {moConfigHost})

    End Sub

    ''' <summary>
    ''' call it after Initialize Screen T4 objects.
    ''' </summary>
    Public Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.OnThemeChanged(sender, e)

        Try
            ' Theme events can arrive while the form is being torn down, so styling is skipped
            ' once disposal has started.
            If (Me.Disposing = False AndAlso Me.IsDisposed = False) Then
                splMiddle.BackColor = Theme.Instance.Styles.SplitterDisplay.BackColor
                moConfigEditor.Renderer = StandardRenderer.DefaultRenderer()
                ThemeController.ApplyThemeToGrid(Me.mgrdPriceLevels)
                ThemeController.ApplyThemeToGrid(moConfigEditor.GridControl)

                '--------------------------------------------------------
                ' Setting Up Grid Controller Header
                '--------------------------------------------------------
                If Not moGridController Is Nothing AndAlso
                    moGridController.GridHeader IsNot Nothing Then
                    moGridController.GridHeader.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                    moGridController.GridHeader.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                End If

                ' Updating tips
                ThemeController.ApplyThemeToTip(ttTips)

                Me.Invalidate(True)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    Protected Sub InitializeScreenText()
        Me.bbApply.Text = DALLEDEX.ResourceManager.GetResourceString(Me.GetType, "Ok")
        Me.bbCancel.Text = DALLEDEX.ResourceManager.GetResourceString(Me.GetType, "Close")
        Me.lblSelect.Text = DALLEDEX.ResourceManager.GetResourceString(Me.GetType, "Name", ResourceStringFormatType.NoChange)
        Me.ttTips.SetToolTip(Me.bbNew, DALLEDEX.ResourceManager.GetResourceString(Me.GetType, "Create a new order template."))
        Me.ttTips.SetToolTip(Me.bbDelete, DALLEDEX.ResourceManager.GetResourceString(Me.GetType, "Delete the currently selected order template."))
    End Sub

    ''' <summary>
    ''' Keeps one form in a Static local. It is rebuilt only when missing or disposed. When an
    ''' undisposed instance exists, it is returned unchanged, so the market and callback given on
    ''' that later call are not stored.
    ''' </summary>
    Private Shared Function GetInstance(ownermarket As Market, templateselected As Action(Of String)) As frmTemplateBuilder
        Static frmInstance As frmTemplateBuilder

        Try

            If frmInstance Is Nothing OrElse frmInstance.IsDisposed = True Then
                frmInstance = New frmTemplateBuilder(ownermarket, templateselected)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return frmInstance
    End Function

    ''' <summary>
    ''' Returns Nothing without showing anything when popupbutton is Nothing. Otherwise it selects
    ''' the template with the given id, or the first combo item when that id is absent from the
    ''' manager, then shows the form non-modally at the popup location, owned by the button's form.
    ''' </summary>
    Public Shared Function Display(popupbutton As BetterButton2, ownermarket As Market, templateid As String, templateselected As Action(Of String)) As frmTemplateBuilder
        Dim frmTemplateBuilderInstance As frmTemplateBuilder = Nothing

        Try

            If Not (popupbutton Is Nothing) Then
                frmTemplateBuilderInstance = frmTemplateBuilder.GetInstance(ownermarket, templateselected)

                '--------------------------------------------------------
                ' For Order ID
                '--------------------------------------------------------
                Dim meOrderSubmissionTemplateBase As OrderSubmissionTemplateBase = Nothing

                ' check if deleted.
                OrderTemplateManager.Instance.Templates.TryGetValue(templateid, meOrderSubmissionTemplateBase)

                frmTemplateBuilderInstance.Initialize(meOrderSubmissionTemplateBase)
                frmTemplateBuilderInstance.TopMost = False

                '--------------------------------------------------------
                ' Showing Modeless Capability
                '--------------------------------------------------------
                If frmTemplateBuilderInstance.Visible = True Then
                    frmTemplateBuilderInstance.Visible = False
                End If
                Dim popuplocation As Point = Util.GetPopupDesktopLocation2(popupbutton, frmTemplateBuilderInstance)
                frmTemplateBuilderInstance.StartPosition = FormStartPosition.Manual
                frmTemplateBuilderInstance.Location = popuplocation

                ' Show with an owner keeps the form modeless while tying it to the caller's
                ' window.
                frmTemplateBuilderInstance.Show(popupbutton.FindForm)

                '--------------------------------------------------------
                ' This Is it. This will refresh the entire instance
                '--------------------------------------------------------
                frmTemplateBuilderInstance.DisplayRefresh()

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return frmTemplateBuilderInstance
    End Function

    ''' <summary>
    ''' Commits any pending cell edit in the price-level grid before repainting, so displayed values
    ''' match the grid's data.
    ''' </summary>
    Private Sub DisplayRefresh()
        Try

            Me.mgrdPriceLevels.CommitChanges()
            Me.mgrdPriceLevels.Refresh()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes a template current. The template is matched to a combo item by UniqueID, not by
    ''' reference, because the combo holds copies. When nothing matches, the first item is used, and
    ''' an empty combo leaves no selection with Delete disabled. The grid controller, header and
    ''' config editor are rebuilt for the chosen template.
    ''' </summary>
    Private Sub Initialize(ByVal template As OrderSubmissionTemplateBase)
        Try
            Me.cboTemplate.ApplyThemeToCombo()
            moTemplate = Nothing
            '--------------------------------------------------------
            ' Place Template Configuration on Grid
            '--------------------------------------------------------
            Me.mgrdPriceLevels.Rows.Clear()
            ' Disposes the old controller and installs the base default, so event handlers never
            ' see Nothing, even when no template ends up selected.
            UpdateGridController(Nothing)
            If Me.cboTemplate.Items.Count = 0 Then
                Me.bbDelete.Enabled = False
            End If

            DisplayRefresh()

            Dim blnFound As Boolean = True
            blnFound = False
            If Not template Is Nothing Then
                For Each obj As Object In Me.cboTemplate.Items
                    Dim master As OrderSubmissionTemplateBase = TryCast(obj, OrderSubmissionTemplateBase)
                    If Not master Is Nothing Then
                        If master.UniqueID = template.UniqueID Then
                            Me.cboTemplate.SelectedItem = master
                            moTemplate = master
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Covers a Nothing argument, an unmatched UniqueID, and SelectionChangeCommitted
            ' passing Nothing. In each case the first item becomes current.
            If Me.cboTemplate.SelectedItem Is Nothing AndAlso Me.cboTemplate.Items.Count > 0 Then
                moTemplate = TryCast(Me.cboTemplate.Items(0), OrderSubmissionTemplateBase)
            End If

            If Not moTemplate Is Nothing Then
                Me.cboTemplate.SelectedItem = moTemplate
                Me.bbDelete.Enabled = True
                UpdateGridController(moTemplate)

                ' Clears every control except the grid from the panel, including the header of the
                ' previous controller, before the new header is added.
                For Each ctrl As Windows.Forms.Control In Me.splMiddle.Panel2.Controls
                    If ctrl IsNot Me.mgrdPriceLevels Then
                        Me.splMiddle.Panel2.Controls.Remove(ctrl)
                    End If
                Next

                ' header
                If moGridController.GridHeader IsNot Nothing Then
                    splMiddle.Panel2.Controls.Add(moGridController.GridHeader)
                    With moGridController.GridHeader
                        .Dock = DockStyle.Top
                        .BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                        .ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                    End With
                    ' WinForms docks controls starting from the back of the z-order. Putting the
                    ' header at index 1 and the grid at index 0 lays the header out at the top
                    ' before the grid takes the remaining space.
                    splMiddle.Panel2.Controls.SetChildIndex(moGridController.GridHeader, 1)
                    splMiddle.Panel2.Controls.SetChildIndex(mgrdPriceLevels, 0)
                End If

                moConfigHost.Init(moTemplate)
            Else
                Me.cboTemplate.SelectedItem = Nothing
                Me.cboTemplate.Text = ""
                Me.bbDelete.Enabled = False
            End If

            ' Width * 2 / 3 is a Double that is rounded into the Integer. For a grid width of 300,
            ' Parameter gets 200 and Value gets 300 - 200 - 5 = 95. For a width of 301, Parameter
            ' gets 201 and Value gets 95.
            Dim columnwidth As Integer = Me.moConfigEditor.GridControl.Width * 2 / 3
            Me.moConfigEditor.GridControl.Columns("Parameter").Width = columnwidth
            Me.moConfigEditor.GridControl.Columns("Value").Width = Me.moConfigEditor.GridControl.Width - columnwidth - 5
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub bbCancel_Click(sender As Object, e As System.EventArgs) Handles bbCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' submit and create a new copy
    ''' </summary>
    Private Sub bbApply_Click(sender As Object, e As System.EventArgs) Handles bbApply.Click
        Try

            Dim blnExit As Boolean = True

            '--------------------------------------------------------
            ' Validation Check... Dictionary<string, OrderSubmissionTemplateBase)
            '--------------------------------------------------------
            Dim moTemplates As Dictionary(Of String, OrderSubmissionTemplateBase) =
                New Dictionary(Of String, OrderSubmissionTemplateBase)

            ' The manager's templates are indexed by UniqueID. Every id still in the combo is then
            ' removed from this dictionary, so what remains are the templates deleted in this
            ' session.
            For Each template As OrderSubmissionTemplateBase In OrderTemplateManager.Instance.Templates
                moTemplates(template.UniqueID) = template
            Next

            For Each obj As Object In Me.cboTemplate.Items
                Dim template As OrderSubmissionTemplateBase = TryCast(obj, OrderSubmissionTemplateBase)
                If Not template Is Nothing Then
                    moTemplates.Remove(template.UniqueID)

                    '--------------------------------------------------------
                    ' Validation
                    '--------------------------------------------------------
                    Dim strMessage As String = ""
                    If template.IsValid(strMessage) = False Then
                        Dialogs.Tip(Me, template.Name & ": " & strMessage, 3000)
                        ' A failed check keeps the form open, so the user can fix the named
                        ' template.
                        blnExit = False
                        Exit For
                    End If
                End If

            Next

            '--------------------------------------------------------
            ' Removing Items From Collection
            ' OrderTemplateManager.Instance.Templates
            '--------------------------------------------------------
            If blnExit = True Then
                ' Removal runs only after every combo item has passed validation. A failure
                ' therefore never leaves the manager half-updated.
                For Each template As OrderSubmissionTemplateBase In moTemplates.Values
                    OrderTemplateManager.Instance.Templates.Remove(template)
                Next

                '--------------------------------------------------------
                ' Modify
                '--------------------------------------------------------
                Dim newtemplates As List(Of OrderSubmissionTemplateBase) = New List(Of OrderSubmissionTemplateBase)
                For Each obj As Object In Me.cboTemplate.Items
                    Dim template As OrderSubmissionTemplateBase = TryCast(obj, OrderSubmissionTemplateBase)
                    If Not template Is Nothing Then newtemplates.Add(template)
                Next

                For Each template As OrderSubmissionTemplateBase In newtemplates
                    OrderTemplateManager.Instance.Templates.AddUpdate(template)
                Next

                ' The callback fires only when a template is current. After it runs, the form
                ' closes.
                If Not moTemplate Is Nothing Then Me.mactionTemplateSelected.Invoke(moTemplate.UniqueID)
                Me.Close()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub bbNew_Click(sender As Object, e As System.EventArgs) Handles bbNew.Click
        Try

            mfrmAddTemplate = New frmAddTemplate
            ' The add-template popup opens just below the New button. The bounds are relative to
            ' pnlBody, which is why they are converted to screen coordinates through that panel.
            mfrmAddTemplate.Display(Me, Me.pnlBody.PointToScreen(New Point(Me.bbNew.Bounds.Location.X, Me.bbNew.Bounds.Location.Y + Me.bbNew.Bounds.Height)))

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a template of the given type with a fresh GUID as its UniqueID. Its names are
    ''' derived from the current combo items, including unsaved ones, so they do not clash with
    ''' templates created earlier in this session. The new template exists only in the combo until
    ''' Apply.
    ''' </summary>
    Private Sub CreateNewTemplate(Optional ByVal name As String = "",
                                  Optional ByVal ordertemplatetype As OrderTemplateType = OrderTemplateType.Batch)
        Dim newtemplate As OrderSubmissionTemplateBase = Nothing

        Try

            If OrderSubmissionTemplateBase.TryCreateOrderTemplate(ordertemplatetype, Guid.NewGuid.ToString, newtemplate) Then
                Dim templates As List(Of OrderSubmissionTemplateBase) = New List(Of OrderSubmissionTemplateBase)

                ' new name and group name
                For Each obj As Object In Me.cboTemplate.Items
                    Dim template As OrderSubmissionTemplateBase = TryCast(obj, OrderSubmissionTemplateBase)
                    If Not template Is Nothing Then templates.Add(template)
                Next
                newtemplate.SetNameFromCollection(templates)
                newtemplate.SetShortNameFromCollection(templates)
                newtemplate.SetGroupName()

                ' The flag is raised while the new item is added and made current through
                ' Initialize.
                mblnIgnore = True
                Me.cboTemplate.Items.Add(newtemplate)
                Me.Initialize(newtemplate)
                mblnIgnore = False
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the current template from the combo only. The manager loses it on Apply, and Cancel
    ''' leaves the manager unchanged. Afterwards the first remaining item becomes current, or the
    ''' form is cleared when none remain.
    ''' </summary>
    Private Sub bbDelete_Click(sender As Object, e As System.EventArgs) Handles bbDelete.Click
        Try

            If Not moTemplate Is Nothing Then
                Dim strMessage As String = DALLEDEX.ResourceManager.GetResourceString(Me.GetType(), "Are you sure you want to delete this order template?")
                If Dialogs.Confirm(Me, strMessage, "Delete Template") = True Then
                    '--------------------------------------------------------
                    ' Removing From DataGridView
                    '--------------------------------------------------------
                    If Me.cboTemplate.Items.Contains(moTemplate) Then Me.cboTemplate.Items.Remove(moTemplate)

                    '--------------------------------------------------------
                    ' Intializing For The Next One
                    '--------------------------------------------------------
                    If Me.cboTemplate.Items.Count = 0 Then
                        Me.cboTemplate.SelectedItem = Nothing
                        Me.cboTemplate.Text = ""
                        Me.Initialize(Nothing)
                    Else
                        moTemplate = TryCast(Me.cboTemplate.Items(0), OrderSubmissionTemplateBase)
                        If Not moTemplate Is Nothing Then Me.cboTemplate.SelectedItem = moTemplate
                        Me.Initialize(moTemplate)
                    End If
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

#Region " Grid Controller "

    Private WithEvents moGridController As OrderTemplateGridControllerBase

    ''' <summary>
    ''' Returns False and leaves the ByRef argument untouched when the combo's selection is not an
    ''' order template.
    ''' </summary>
    Private Function TryGetSelectedTemplate(ByRef template As OrderSubmissionTemplateBase) As Boolean
        Dim blnReturnValue As Boolean = False

        Try
            Dim mastertemplate As OrderSubmissionTemplateBase = Nothing
            mastertemplate = TryCast(Me.cboTemplate.SelectedItem, OrderSubmissionTemplateBase)
            If Not mastertemplate Is Nothing Then
                blnReturnValue = True
                template = mastertemplate
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Disposes any existing controller before creating the one that matches the template's type.
    ''' With a Nothing template, the base controller is created without Init, so handlers such as
    ''' ConfigurationChanged always have an object to call.
    ''' </summary>
    Private Sub UpdateGridController(ByVal template As OrderSubmissionTemplateBase)
        Try

            If Not moGridController Is Nothing Then
                moGridController.Dispose()
                moGridController = Nothing
            End If

            ' creating new controller
            If Not template Is Nothing Then
                Select Case template.TemplateType
                    Case OrderTemplateType.AutoOCOm
                        moGridController = New GridControllers.AutoOCOmGridController
                    Case OrderTemplateType.Spark2
                        moGridController = New GridControllers.Spark2GridController
                    Case OrderTemplateType.Batch
                        moGridController = New GridControllers.BatchGridController
                    Case OrderTemplateType.Slice
                        moGridController = New GridControllers.SlicerGridController
                End Select

                ' initialize after creating a new controller
                moGridController.Init(mgrdPriceLevels, template, Me.moOwnerMarket)
            End If

            ' default controller
            If moGridController Is Nothing Then
                moGridController = New GridControllers.OrderTemplateGridControllerBase
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

#Region "cboTemplate Selected Item "

    Private Sub cboTemplate_GotFocus(sender As Object, e As System.EventArgs) Handles cboTemplate.GotFocus
        ' Clears the text highlight the combo applies when it gains focus.
        Me.cboTemplate.SelectionLength = 0
    End Sub

    ''' <summary>
    ''' Fires only for selections the user commits. Because of this, setting SelectedItem in code
    ''' does not re-enter Initialize.
    ''' </summary>
    Private Sub cboTemplate_SelectionChangeCommitted(sender As Object, e As System.EventArgs) Handles cboTemplate.SelectionChangeCommitted
        Try

            Dim template As OrderSubmissionTemplateBase = Nothing

            TryGetSelectedTemplate(template)
            Me.Initialize(template)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

#Region "Refresh Order Templates"

    ''' <summary>
    ''' Syncs the combo with the manager. Items whose UniqueID the manager no longer has are
    ''' removed, and manager templates with no combo item are added as CopyTo results. Edits in the
    ''' form go to those objects until Apply writes them back. A duplicate UniqueID among the combo
    ''' items makes Dictionary.Add throw, and the Catch then skips all removals and additions.
    ''' </summary>
    Private Sub RefreshOrderTemplates()
        ' BeginUpdate suspends repainting during the bulk changes. The Finally guarantees
        ' EndUpdate even when an exception is traced.
        Me.cboTemplate.BeginUpdate()
        Try
            Dim LostTemplates As List(Of OrderSubmissionTemplateBase) =
                New List(Of OrderSubmissionTemplateBase)

            Dim contains As Dictionary(Of String, OrderSubmissionTemplateBase) = New Dictionary(Of String, OrderSubmissionTemplateBase)
            For Each template As OrderSubmissionTemplateBase In Me.cboTemplate.Items

                If OrderTemplateManager.Instance.Templates.ContainsKey(template.UniqueID) = False Then
                    LostTemplates.Add(template)
                Else
                    contains.Add(template.UniqueID, template)
                End If
            Next

            Dim NewTemplates As List(Of OrderSubmissionTemplateBase) =
                New List(Of OrderSubmissionTemplateBase)
            For Each template As OrderSubmissionTemplateBase In OrderTemplateManager.Instance.Templates
                If contains.ContainsKey(template.UniqueID) = False Then
                    NewTemplates.Add(template)
                End If
            Next

            '--------------------------------------------------------
            ' Removing Deleted Items
            '--------------------------------------------------------
            For Each template As OrderSubmissionTemplateBase In LostTemplates
                Me.cboTemplate.Items.Remove(template)
            Next

            '--------------------------------------------------------
            ' Adding New Items
            '--------------------------------------------------------
            For Each template As OrderSubmissionTemplateBase In NewTemplates
                Dim mastertemplate As OrderSubmissionTemplateBase = Nothing
                ' The combo receives the object produced by CopyTo, not the object read from the
                ' manager.
                template.CopyTo(mastertemplate)
                Me.cboTemplate.Items.Add(mastertemplate)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        Finally
            Me.cboTemplate.EndUpdate()
        End Try
    End Sub

#End Region

#Region " Event Functionality "

    Private Sub mfrmAddTemplate_AddTemplate(type As OrderTemplateType) Handles mfrmAddTemplate.AddTemplate
        Try
            ' Values outside OrderTemplateType are ignored, so only defined template types reach
            ' TryCreateOrderTemplate.
            If [Enum].IsDefined(GetType(OrderTemplateType), type) Then
                CreateNewTemplate(ordertemplatetype:=type)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub bbDrop_Click(sender As Object, e As System.EventArgs)
        Me.cboTemplate.DroppedDown = True
    End Sub

    ''' <summary>
    ''' Redraws the price-level grid after a parameter changes in the editor.
    ''' </summary>
    Private Sub moConfigHost_ConfigurationChanged(sender As Object, e As System.EventArgs) Handles moConfigHost.ConfigurationChanged
        moGridController.RefreshDisplay()
    End Sub

    Private Sub moConfigHost_TemplatePostConfig(sender As Object, e As System.EventArgs) Handles moConfigHost.TemplatePostConfig
        moGridController.RefreshDisplay()
    End Sub

    Private Sub splMiddle_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles splMiddle.SplitterMoved
        ' Sends focus back to the grid after the splitter is dragged or clicked, so keyboard input
        ' keeps going to the grid.
        Me.mgrdPriceLevels.Focus()
    End Sub

    Private Sub splMiddle_GotFocus(sender As Object, e As System.EventArgs) Handles splMiddle.GotFocus
        Me.mgrdPriceLevels.Focus()
    End Sub

    Private Sub splMiddle_MouseUp(sender As Object, e As MouseEventArgs) Handles splMiddle.MouseUp
        Me.mgrdPriceLevels.Focus()
    End Sub

    Private Sub frmTemplateBuilder_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try

            ' Runs only for an owned form still set to CenterScreen. Display switches to Manual
            ' before showing, so this path does not run for forms opened through Display.
            If Not Me.Owner Is Nothing AndAlso Me.StartPosition = FormStartPosition.CenterScreen Then
                Dim ptOwnerCenter As Point = New Point(Me.Owner.Left + (Me.Owner.Width / 2), Me.Owner.Top - (Me.Owner.Height / 2))
                Dim scrTarget As Screen = Screen.FromPoint(ptOwnerCenter)
                ' Centers the form in the working area of the screen that contains the point
                ' computed from the owner. For example, a working area at left 0 with width 1920
                ' and a form 600 wide gives X = 0 + (1920 - 600) / 2 = 660.
                Me.Location = New Point(scrTarget.WorkingArea.Left + (scrTarget.WorkingArea.Width - Me.Width) / 2,
                                         scrTarget.WorkingArea.Top + (scrTarget.WorkingArea.Height - Me.Height) / 2)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
