' Provides the tool-button actions, screen text, selection and search helpers, and the
' configuration-host plumbing for the account board grid. ToolClick reads the chosen action from
' the split button's Tag and exports pgAccounts to PDF, Excel or the clipboard. Each export is
' titled from the selected ddTabs item. GetConfigurationParameters gathers configurable components
' and extended config into a ConfigBuilder tied to the lazily built ConfigContext, whose
' registered editors are reused on every call. GetColumnExConfig turns each non-hidden column of
' the selected layout into a Boolean visibility parameter, and PostConfig hands edits to
' ConfigChanged, flagging visibility changes.
Imports DALLEDEX.APIPlus
Imports T4.Definitions
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Configuration.GridEditors

Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Forms

Imports DALLEDEX.T4Screen2.AccountBoard
Imports DALLEDEX.T4Screen2.AccountGrids.AccountGridHelpers
Imports DALLEDEX.T4Screen2.Properties.Editors
Imports DALLEDEX.T4Screen2.Settings


Namespace AccountBoard

Partial Public Class AccountBoardGrid2
    Inherits ctlCoreBase
    Implements IConfigHost, ISettings

#Region "Objects"

#Region "Collapsible window to describe view"
    ''' <summary>
    ''' Signature for handlers that receive a text description of the current view as a single
    ''' string.
    ''' </summary>
    Public Delegate Sub ViewDescriptionEventHandler(pstrDescription As String)
#End Region

#End Region

#Region "DataMembers"


#End Region

#Region "Form Load"

    ''' <summary>
    ''' Clicking the split button itself repeats the last chosen action stored in Tag. Clicking a
    ''' menu item first makes that item the button's current action, copying its name, tooltip and
    ''' image, and then runs it.
    ''' </summary>
    Private Sub ToolClick(sender As Object, e As System.EventArgs)
        Try

            Dim lsAction As String
            If TypeOf (sender) Is ToolStripSplitButton Then
                'nop
            Else
                ' Any sender that is not the split button is cast to ToolStripBetterMenuItem;
                ' another type throws here and ends up in the trace below.
                Dim lmnu As ToolStripBetterMenuItem = CType(sender, ToolStripBetterMenuItem)
                Me.tssbTools.Tag = lmnu.Name
                Me.tssbTools.ToolTipText = lmnu.ToolTipText
                tssbTools.AutoToolTip = True
                Me.tssbTools.ImageResource = CType(sender, ToolStripBetterMenuItem).ImageResource
            End If

            ' Tag is Nothing until a menu item has been chosen once, in which case no case below
            ' matches and nothing happens.
            lsAction = CType(Me.tssbTools.Tag, String)

            Select Case lsAction
                Case "PDF"
                    ' The title is "Search" when the Search tab is selected and otherwise the
                    ' tab's dropdown text. With no tab selected, nothing is exported.
                    Dim ddi = ddTabs.DropDownItem
                    If ddi IsNot Nothing Then
                        Dim lsTitle As String = "Search"
                        If ddi.Name <> "Search" Then
                            lsTitle = ddi.TextDropdown
                        End If
                        GridToPDF(pgAccounts, ParentForm, lsTitle)
                    End If

                Case "Copy"
                    Me.GridToClipboard()

                Case "Excel"
                    ' Same title rule as PDF, with the localized board name passed alongside it.
                    Dim ddi = ddTabs.DropDownItem
                    If ddi IsNot Nothing Then
                        Dim lsTitle As String = "Search"
                        If ddi.Name <> "Search" Then
                            lsTitle = ddi.TextDropdown
                        End If
                        OpenXMLUtil.GridToExcel(pgAccounts, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Account Board"), lsTitle)
                    End If


            End Select

        Catch loEx As Exception

            ' Failures are traced rather than rethrown, so an export error never escapes the click
            ' handler.
            modTrace.TraceException(TraceLevel.Error, loEx, "", "")

        End Try
    End Sub


    ''' <summary>
    ''' Builds tab-separated text with a title line, one header line of all visible level-0 then
    ''' level-1 captions, and then the rows. A parent with children becomes one line per child, each
    ''' prefixed by the parent's cells, so parent values repeat on every child line.
    ''' </summary>
    Private Sub GridToClipboard()
        Try
            Dim loSB As New StringBuilder

            'title
            Dim ddi = ddTabs.DropDownItem
            ' The title line is omitted when no tab is selected.
            If ddi IsNot Nothing Then
                Dim lsTitle As String = "Search"
                If ddi.Name <> "Search" Then
                    lsTitle = ddi.TextDropdown
                End If
                loSB.AppendLine(ResourceManager.GetResourceString(Me.GetType(), "Account Board") & vbTab & ResourceManager.GetResourceString(Me.GetType(), "View", ResourceStringFormatType.Capitalized) & " " & lsTitle)
            End If

            'column headers
            Dim lsCurr As String = ""
            For Each lCol In Me.pgAccounts.GetColumns(0)
                If lCol.Visible Then
                    If lsCurr <> "" Then
                        lsCurr &= vbTab & lCol.Caption
                    Else
                        lsCurr = lCol.Caption
                    End If
                End If
            Next
            ' Level-1 captions continue on the same header line as the level-0 captions, matching
            ' how child cells are appended after parent cells.
            For Each lCol In Me.pgAccounts.GetColumns(1)
                If lCol.Visible Then
                    If lsCurr <> "" Then
                        lsCurr &= vbTab & lCol.Caption
                    Else
                        lsCurr = lCol.Caption
                    End If
                End If
            Next
            loSB.AppendLine(lsCurr)

            'rows
            Dim lRows = New List(Of DALLEDEX.T4Grid.StackedGrid.StackedGridViewRow)(pgAccounts.GetRowSnapshot(False))
            If lRows IsNot Nothing Then
                For Each lRow In lRows
                    Dim lsDel As String = ""
                    Dim lsRowLevel0 As String = ""

                    For Each lCol In Me.pgAccounts.GetColumns(0)
                        If lCol.Visible Then
                            ' A cell is written only when the column's DataIndex lies within the
                            ' row's RowData bounds. For example, RowData with indexes 0–4 skips a
                            ' column whose DataIndex is 7. RowData must be an Object array for the
                            ' cast to succeed.
                            If DirectCast(lRow.RowData, Object()).GetLowerBound(0) <= lCol.DataIndex AndAlso lCol.DataIndex <= DirectCast(lRow.RowData, Object()).GetUpperBound(0) Then
                                lsRowLevel0 &= lsDel & lRow.GetFormattedCellText(lCol)
                                lsDel = vbTab
                            End If
                        End If
                    Next

                    If lRow.ChildRows IsNot Nothing AndAlso lRow.ChildRows.Count > 0 Then

                        ' This keeps the separator state after the parent cells, so a child's
                        ' first cell gets a leading tab only if the parent wrote at least one
                        ' cell. For example, parent "A\tB" plus child "C" gives "A\tB\tC".
                        Dim lsDelLevel0 As String = lsDel
                        For Each lChildRow In lRow.ChildRows
                            Dim lsRowLevel1 As String = ""
                            ' The separator is reset for each child so that every child line
                            ' starts from the same parent prefix.
                            lsDel = lsDelLevel0

                            For Each lCol In Me.pgAccounts.GetColumns(1)
                                If lCol.Visible Then
                                    If DirectCast(lChildRow.RowData, Object()).GetLowerBound(0) <= lCol.DataIndex AndAlso lCol.DataIndex <= DirectCast(lChildRow.RowData, Object()).GetUpperBound(0) Then
                                        lsRowLevel1 &= lsDel & lChildRow.GetFormattedCellText(lCol)
                                        lsDel = vbTab
                                    End If
                                End If
                            Next

                            loSB.AppendLine(lsRowLevel0 & lsRowLevel1)
                        Next
                    Else
                        ' Rows without children produce a line of parent cells only.
                        loSB.AppendLine(lsRowLevel0)
                    End If
                Next
            End If

            ' Passing True keeps the text on the clipboard after the application exits.
            Clipboard.SetDataObject(loSB.ToString, True)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Assigns localized captions, checked and unchecked texts, and tooltips to the menu items and
    ''' search and filter controls.
    ''' </summary>
    Protected Sub InitializeScreenText()
        Me.mnuAcctSwitchAccount.Text = ResourceManager.GetResourceString(Me.GetType(), "Switch Account To")
        Me.mnuAcctShowOrders.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Orders")
        Me.mnuAcctShowFills.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Fills")
        mnuAcctAccountReport.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Account Report")
        mnuAcctAnalyzer.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Portfolio Analysis")
        mnuAcctQuoteBoardFromPositions.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Quote Board")
        mnuAcctActivity.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Account Activity")
        ddcbFirms.UncheckItemText = ResourceManager.GetResourceString(Me.GetType(), "All", ResourceStringFormatType.None)
        bldlFirm.Text = ResourceManager.GetResourceString(Me.GetType(), "Firm", ResourceStringFormatType.Capitalized)
        bcbCase.Text = ResourceManager.GetResourceString(Me.GetType(), "Ignore Case")
        bcbCase.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Match Case")
        lblSearch.Text = ResourceManager.GetResourceString(Me.GetType(), "Enter part of the account name or account code", ResourceStringFormatType.Capitalized)
        mnuPosAccountContract.Text = ResourceManager.GetResourceString(Me.GetType(), "Show Account Contract")

        ttTips.SetToolTip(ddcbFirms, ResourceManager.GetResourceString(Me.GetType(), "All Accounts vs. My Current Account"))
        ttTips.SetToolTip(bcbCase, ResourceManager.GetResourceString(Me.GetType(), "Ignore Case"))
        ttTips.SetToolTip(txtSearch, ResourceManager.GetResourceString(Me.GetType(), "Value To Be Searched On"))
        ' This second call replaces the ddcbFirms tooltip set above, so the firm filter text is
        ' the one shown.
        ttTips.SetToolTip(ddcbFirms, ResourceManager.GetResourceString(Me.GetType(), "Firm Filter"))

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Forgets the selected account, clears the grid's selection and focus, and refreshes it so the
    ''' change is drawn. It does nothing if the grid does not exist.
    ''' </summary>
    Public Sub ClearSelection()
        Try
            If Me.pgAccounts IsNot Nothing Then
                Me.moSelectedAccount = Nothing
                Me.pgAccounts.ClearSelection()
                Me.pgAccounts.ClearFocus()
                Me.pgAccounts.Refresh()
            End If
        Catch loEx As Exception
            modTrace.TraceException(TraceLevel.Error, loEx, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns the search toggle on if needed, then selects the existing text so the next keystrokes
    ''' replace it.
    ''' </summary>
    Public Sub ClearSearch()
        If Not tsbSearch.Checked Then
            tsbSearch.Checked = True
        End If
        Me.txtSearch.SelectAll()
        Me.txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' Stores the parent window as a saved window. It does nothing when the control is not hosted
    ''' in a frmCore.
    ''' </summary>
    Public Sub SaveCopy()
        Dim loCore = TryCast(Me.ParentForm, frmCore)

        If loCore IsNot Nothing Then
            GlobalCore.Settings.SavedWindows.AddSaved(loCore, "", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Stores the parent window as the quick default. Like SaveCopy, it is skipped outside a
    ''' frmCore.
    ''' </summary>
    Public Sub SetAsDefault()
        Dim loCore = TryCast(Me.ParentForm, frmCore)

        If loCore IsNot Nothing Then
            GlobalCore.Settings.SavedWindows.AddQuick(loCore, "")
        End If
    End Sub
#End Region

#Region "Configuration Management"

    ''' <remarks>Get parameters that can be configured statically to this control</remarks>
    Public Function GetConfigurationParameters() As System.Collections.Generic.IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        ' The builder is created outside the Try, so on an error whatever parameters were already
        ' added are still returned.
        Dim loBuilder = New ConfigBuilder(Me, Me.ConfigContext)

        Try
            For Each loComponent In Me.GetConfigurables()
                loBuilder.AddComponent(loComponent)
            Next

            loBuilder.AddParams(Me.GetExConfig, False)
        Catch ex As Exception
            'gotta catch 'em all
            Tracing.ErrorTrace("PropertyConfigHost::GetConfigurationParameters(), Error: {0}", ex)
        End Try

        Return loBuilder
    End Function

    ''' <remarks>This gives us the ability to share editors with our other config hosts, while also allowing the hosts to define their own.</remarks>
    Public ReadOnly Property ConfigContext() As ConfigContext Implements IConfigHost.ConfigContext
        Get
            ' The context is built once on first access and cached in moContext. Later calls get
            ' the same instance, so the editors registered here are shared by every configuration
            ' pass.
            If (moContext Is Nothing) Then
                moContext = New ConfigContext
                moContext.RegisterEditor("OrderTagEditor",
                                       Function()
                                           Return New StringListEditor("Add Order Tags...")
                                       End Function)

                ' Sound settings open a .wav file picker starting at Audio_Path, and the value is
                ' displayed with its ToString text.
                moContext.RegisterEditor("SoundFileOpen",
                                         Function() New UserEdit.Editors.FileOpenEditor("Wav (*.Wav)|*.Wav", "Wav", Audio_Path()),
                                         Function(oVal As Object)
                                             Return oVal.ToString
                                         End Function)


                ' Zero displays as "Click to edit..."; any other value gets two decimals with
                ' grouping, so 1234.5 shows as "1,234.50". A value that is not a Decimal fails the
                ' DirectCast, is traced, and the placeholder is shown.
                moContext.RegisterEditor("Numeric2DecimalsZeroOff",
                                         Function()
                                             Return New UserEdit.Editors.NumericSpinEditor()
                                         End Function,
                                         Function(oVal As Object)
                                             Dim lsRet As String = "Click to edit..."
                                             Try
                                                 Dim ldVal As Decimal = DirectCast(oVal, Decimal)
                                                 If ldVal <> 0 Then
                                                     lsRet = ldVal.ToString("#,###,###,##0.00")
                                                 End If
                                             Catch lx As Exception
                                                 TraceException(TraceLevel.Error, lx, "", "")
                                             End Try
                                             Return lsRet
                                         End Function)

                ' Same as the decimal editor but for Integer values without decimals, so 1500000
                ' shows as "1,500,000" and 0 shows the placeholder.
                moContext.RegisterEditor("NumericIntegerZeroOff",
                                         Function()
                                             Return New UserEdit.Editors.NumericSpinEditor()
                                         End Function,
                                         Function(oVal As Object)
                                             Dim lsRet As String = "Click to edit..."
                                             Try
                                                 Dim liVal As Integer = DirectCast(oVal, Integer)
                                                 If liVal <> 0 Then
                                                     lsRet = liVal.ToString("#,###,###,##0")
                                                 End If
                                             Catch lx As Exception
                                                 TraceException(TraceLevel.Error, lx, "", "")
                                             End Try
                                             Return lsRet
                                         End Function)

                ' StyleTitlebar properties open a popup editor bound to this same context, and
                ' their display is drawn by Theme.CustomRenderStyleProperty.
                moContext.RegisterEditor(GetType(StyleTitlebar),
                                         Function()
                                             Return New ConfigurablePopupEditor(Me, moContext)
                                         End Function, AddressOf Theme.CustomRenderStyleProperty)

            End If

            Return moContext
        End Get
    End Property

    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Handles column visibility=true and other column parameters as needed.
    ''' </summary>
    Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
        Try
            ' Column visibility edits are passed to ConfigChanged with True; every other parameter
            ' is passed with False.
            If TypeOf (e.Parameter.Parameter) Is StackedPerfGridColumVisibilityParameter Then
                ConfigChanged(e, True)
            Else
                ConfigChanged(e, False)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ctrlCoreBase.PostConfig(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the configuration collection for current grid layout containing column visibility params (for current collapse states).
    ''' </summary>
    ''' <returns>An IEnumerable(of ConfigParameter)</returns>
    Public Function GetColumnExConfig(ByVal poGrid As StackedPerfGrid) As IEnumerable(Of ConfigParameter)
        ' liOrdinal runs across all levels, so ordering is continuous over the whole layout. Group
        ' indexes follow the order in which groups first appear; for example, groups "Risk",
        ' "P&L", "Risk" get indexes 0, 1, 0.
        Dim loConfigs As New List(Of ConfigParameter)
        Dim liOrdinal = 0
        Dim loLayout = poGrid.SelectedGridLayout
        Dim loGroupNameIndices As New Dictionary(Of String, Integer)

        ' column settings
        For liLevel = 0 To loLayout.LevelCount - 1
            Dim lCollection As List(Of StackedPerfGridColumn) = New List(Of StackedPerfGridColumn)(loLayout.GetColumns(liLevel))
            ' Within a level, columns are offered in ConfigOrdinal order, not grid order.
            lCollection.Sort(Function(col1, col2) col1.ConfigOrdinal.CompareTo(col2.ConfigOrdinal))

            ' Each column is cast to AccountBoardColumn by the loop variable, so a column of
            ' another type throws.
            For Each loCol As AccountBoardColumn In lCollection
                ' Hidden columns are not offered and do not use up an ordinal.
                If loCol.Hidden Then Continue For
                Dim lsCaption As String = loCol.ConfigCaption
                ' Falls back to the grid caption when no configuration caption is set.
                If String.IsNullOrWhiteSpace(lsCaption) Then lsCaption = loCol.Caption

                Dim loParameter As New StackedPerfGridColumVisibilityParameter(liLevel, loCol)
                Dim loAttr As New PropertyConfigAttribute(lsCaption, loCol.Tip, liOrdinal)
                Dim liGroupIndex As Integer
                If Not loGroupNameIndices.TryGetValue(loCol.ConfigGroup, liGroupIndex) Then
                    liGroupIndex = loGroupNameIndices.Count
                    loGroupNameIndices.Add(loCol.ConfigGroup, liGroupIndex)
                End If
                Dim loConfigParam As New ConfigParameter(Me, loLayout, liGroupIndex, loCol.ConfigGroup, loCol.Caption,
                                                         liOrdinal, liOrdinal, loParameter, loAttr)
                loConfigs.Add(loConfigParam)
                liOrdinal += 1
            Next
        Next

        Return loConfigs
    End Function


    ''' <summary>
    ''' Exposes one column's Visible flag as a Boolean IParameter, reading and writing the live
    ''' column object.
    ''' </summary>
    Private Class StackedPerfGridColumVisibilityParameter
        Implements IParameter

        Private moColumn As StackedPerfGridColumn
        Private ReadOnly msID As String

        Public Sub New(piLevel As Integer, poCol As StackedPerfGridColumn)
            ' The Id combines level and column name, for example "1|Margin", so same-named columns
            ' on different levels stay distinct.
            msID = String.Format("{0}|{1}", piLevel, poCol.Name)
            moColumn = poCol
        End Sub

        Public ReadOnly Property Id() As String Implements IParameter.Id
            Get
                Return msID
            End Get
        End Property

        Public ReadOnly Property ParameterType() As Type Implements IParameter.ParameterType
            Get
                Return GetType(Boolean)
            End Get
        End Property

        Public Function GetValue() As Object Implements IParameter.GetValue
            Return moColumn.Visible
        End Function

        Public Function SetValue(value As Object) As Boolean Implements IParameter.SetValue
            ' DisplayIndex is set to Int32.MaxValue on every set, whether the column is being
            ' shown or hidden, before Visible is applied.
            moColumn.DisplayIndex = Int32.MaxValue
            moColumn.Visible = DirectCast(value, Boolean)
            ' Always reports success; a non-Boolean value throws at the DirectCast instead.
            Return True
        End Function

        Public Function GetDefaultValue() As Object Implements IParameter.GetDefaultValue
            ' There is no default, so Nothing is returned.
            Return Nothing
        End Function

    End Class

#End Region

End Class

End Namespace
