Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Controllers.MouseHighlight

Namespace Portfolio

    ''' <summary>
    ''' The analyzer window's start-up, its report tabs and settings: one tab per report kind; the
    ''' checked tab, the account, the analysis config (AnalyzerFormConfig) and the splitter are
    ''' saved with the window and restored when it opens.
    ''' </summary>
    Partial Public Class frmOptionsAnalyzer

        ''' <summary>
        ''' Each tab's name is the key that RunReport switches on to pick a report, and SaveSettings
        ''' and LoadSettings store and restore it through the AnalyzerTab attribute. Renaming a
        ''' constant therefore stops a saved tab from being restored. RunReport treats every name
        ''' that begins with "Slide" as a slide report, and SlideCombined is its fallback. The
        ''' constructor builds the tabs and the analysis, OnLoad restores saved settings and then
        ''' runs the first report, and later account, tab or config changes call RunReport again.
        ''' The context menus act on the cell saved in moHitInfo when the report grid was last
        ''' pressed.
        ''' </summary>
        Private Const cTabTrades As String = "Trades"
        Private Const cTabAccountNet As String = "AccountNet"
        Private Const cTabAccountInventory As String = "AccountInventory"
        Private Const cTabVerticalGreekNet As String = "VerticalGreekNet"
        Private Const cTabSlideMonth As String = "SlideMonth"
        Private Const cTabSlideContractMonth As String = "SlideContractMonth"
        Private Const cTabSlideContract As String = "SlideContract"
        Private Const cTabSlideNet As String = "SlideNet"
        Private Const cTabSlideCombined As String = "SlideCombined"

        ''' <summary>
        ''' These attribute names are written onto the same settings node as the config and sit
        ''' alongside the values ConfigUtil saves there.
        ''' </summary>
        Private Const cAttrTab As String = "AnalyzerTab"
        Private Const cAttrAccount As String = "AnalyzerAccountID"
        Private Const cAttrSplitter As String = "AnalyzerSplitterDistance"

        ''' <summary>
        ''' RunReport returns at once while this is False, so account or tab selections made during
        ''' construction or LoadSettings run no report until OnLoad has finished.
        ''' </summary>
        Private mblnLoaded As Boolean = False

        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.PortfolioAnalyzer, IcoResource.IcoOptions)

            InitializeComponent()

            ' A fresh Guid per window gives each analyzer its own ObjectId in the settings UI.
            mConfigId = Guid.NewGuid()
            moCContext = ConfigContext.Default
            moAnalysis = New Analysis()
            ' The config gets a function instead of a report, so it reads whatever report is
            ' current each time, and Nothing once moAnalysis is gone.
            moConfig = New Config.AnalyzerFormConfig(Function() If(moAnalysis Is Nothing, Nothing, moAnalysis.CurrentReport))
            ' This view stands until LoadSettings replaces it with the view for the restored
            ' ViewID.
            moViewConfig = Settings.SharedSettingsHost.Instance.PortfolioViews.GetView(Nothing)
            moConfig.ViewID = moViewConfig.ObjectId

            ddmViews = New ToolStripDropDownMenu()
            ddbViews.DropDown = ddmViews

            ' The tabs must exist before LoadSettings, because LoadSettings selects the saved tab
            ' by looking up its name in ddTabs.
            CreateTabs()
            CreateSplitItems()
            ShowWindowMenus()

            moAccountComboController = New AccountComboController(tsacAccounts.AccountSearch, picFocus)
            moAccountComboController.Init()

            ' This first Load binds both grids to the config before any account is known.
            ' RunReport calls Load again to clear the grids whenever no account is selected.
            moAnalysis.Load(grdReport, grdExclusions, moConfig)
            CombineText = True
            ' Each grid's menu acts on the cell pressed last (moHitInfo).
            grdReport.ContextMenuStrip = mnuContext
            grdExclusions.ContextMenuStrip = mnuContextEx
        End Sub

        Private Sub CreateTabs()
            Dim items As New List(Of DropDownItem)
            ' Each tab's name serves as both its key and its tag. The English text is used as a
            ' resource key to get the caption shown.
            Dim add = Sub(name As String, text As String, width As Integer)
                          items.Add(New DropDownItem(name, name, ResourceManager.GetResourceString(Me.GetType, text), Nothing, Nothing, Nothing, width, Nothing, Nothing, Nothing, ContentAlignment.MiddleCenter, ImageLayout.Zoom))
                      End Sub
            ' Tabs appear in the order they are added. SlideCombined comes first, so
            ' SelectFirstItem in OnLoad falls back to the same report RunReport uses when no tab
            ' is selected.
            add(cTabSlideCombined, "Slide Combined", 100)
            add(cTabSlideNet, "Slide Net", 70)
            add(cTabSlideContract, "Slide Contract", 90)
            add(cTabSlideContractMonth, "Slide Contract Month", 120)
            add(cTabSlideMonth, "Slide Month", 80)
            add(cTabVerticalGreekNet, "Greeks Net", 80)
            add(cTabAccountInventory, "Inventory", 70)
            add(cTabAccountNet, "Accounts", 70)
            add(cTabTrades, "Trades", 60)
            ddTabs.SetTabs(items)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            ' Restoring settings inside SuspendLayout avoids a relayout for each restored control.
            ' The Try makes sure that a restore failure still resumes layout, marks the form
            ' loaded and runs a report.
            SuspendLayout()
            Try
                LoadSettings(StartupParams.Settings)
                ' An account passed in the startup parameters is selected after LoadSettings, so
                ' it overrides the account saved with the settings.
                If StartupParams.Account IsNot Nothing Then
                    moAccountComboController.SelectAccount(StartupParams.Account)
                ElseIf Not String.IsNullOrEmpty(StartupParams.AccountID) Then
                    moAccountComboController.SelectAccount(StartupParams.AccountID)
                End If
                ' If no saved tab was restored, the first tab is used.
                If ddTabs.DropDownItem Is Nothing Then ddTabs.SelectFirstItem()
                SetToolTips()
                SetExpandControlsOnToolStrip()
                UpdateMouseOverHighlighting()
                UpdateMouseSelect()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ResumeLayout(False)
            ' This flag is set only after every restore step, just before the first report, so
            ' RunReport can run from here on.
            mblnLoaded = True
            RunReport()
            ' GlobalCore is checked first because it may be Nothing.
            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then components.Dispose()
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            ' The analysis is disposed on close. The highlight controller is only dropped here,
            ' not unregistered.
            If moAnalysis IsNot Nothing Then
                moAnalysis.Dispose()
            End If
            moMouseHighlight = Nothing
        End Sub

        ''' <summary>
        ''' Runs the report of the checked tab for the account in the combo (the account net report
        ''' runs over every account), then refreshes the caption, warnings and slide buttons.
        ''' </summary>
        Private Sub RunReport()
            ' Calls made before OnLoad has finished, after close, or once the form is disposed do
            ' nothing.
            If Not mblnLoaded OrElse moAnalysis Is Nothing OrElse IsDisposed Then Return
            Try
                Dim tab As DropDownItem = ddTabs.DropDownItem
                ' With no tab selected, the combined slide report runs.
                Dim tabname As String = If(tab Is Nothing, cTabSlideCombined, tab.Name)
                Dim account As Account = Nothing
                moAccountComboController.TryGetAccount(account)
                ' Every report except the account net report needs an account. Without one, Load
                ' clears the grids back to their empty, bound state.
                If account Is Nothing AndAlso tabname <> cTabAccountNet Then
                    moAnalysis.Load(grdReport, grdExclusions, moConfig)
                Else
                    Select Case tabname
                        Case cTabTrades : moAnalysis.RunTradeReport(moConfig, account)
                        Case cTabAccountNet : moAnalysis.RunAccountNetReport(moConfig)
                        Case cTabAccountInventory : moAnalysis.RunAccountInventoryReport(moConfig, account)
                        Case cTabVerticalGreekNet : moAnalysis.RunVerticalNetGreekReport(moConfig, account)
                        Case cTabSlideMonth : moAnalysis.RunSlideReportMarket(moConfig, account)
                        Case cTabSlideContractMonth : moAnalysis.RunSlideContractMonthReport(moConfig, account)
                        Case cTabSlideContract : moAnalysis.RunSlideContractReport(moConfig, account)
                        Case cTabSlideNet : moAnalysis.RunSlideNetReport(moConfig, account)
                        Case Else : moAnalysis.RunSlideCombinedReport(moConfig, account)
                    End Select
                End If
                ' The five slide tab names share the "Slide" prefix. Any new tab whose name starts
                ' with "Slide" will also get the slide controls.
                Dim isslide As Boolean = tabname.StartsWith("Slide")
                HideControls(Not isslide)
                ' The trades, account net and Greeks net reports have no rows to collapse, so
                ' their expand and collapse buttons are hidden.
                HideCollapseExpandButtons(tabname = cTabTrades OrElse tabname = cTabAccountNet OrElse tabname = cTabVerticalGreekNet)
                DisplayRefresh()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Caption, warning strip and view tooltip after a report or setting change.</summary>
        Private Sub DisplayRefresh()
            Try
                ' The caption and warnings are built from the current report, so nothing is
                ' refreshed until a report has been run or loaded.
                If moAnalysis Is Nothing OrElse moAnalysis.CurrentReport Is Nothing Then Return
                Me.Text = GetDescription(True, False)
                UpdateVisibiltyForWarnings()
                UpdateVisibilityforToolstrip()
                SetToolTipsForTSViews()
                grdReport.Invalidate()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The crosshair setting as the report grid's mouse-over highlight; none removes it.</summary>
        Private Sub UpdateMouseOverHighlighting()
            Try
                ' The old controller is unregistered before it is replaced, so the grid never has
                ' two highlight controllers attached.
                If moMouseHighlight IsNot Nothing Then moMouseHighlight.UnRegister()
                moMouseHighlight = Nothing
                Dim highlight As Highlight = Highlight.None
                ' Any crosshair type not listed keeps Highlight.None, which means no controller is
                ' created.
                Select Case moConfig.CrosshairType
                    Case Config.AnalyzerFormConfig.TypeOfCrosshairs.CrosshairCell : highlight = Highlight.Cell
                    Case Config.AnalyzerFormConfig.TypeOfCrosshairs.CrosshairRow : highlight = Highlight.Row
                    Case Config.AnalyzerFormConfig.TypeOfCrosshairs.CrosshairColumnn : highlight = Highlight.Column
                    Case Config.AnalyzerFormConfig.TypeOfCrosshairs.CrosshairRowAndColumn : highlight = Highlight.RowAndColumn
                End Select
                If highlight <> Highlight.None Then
                    moMouseHighlight = New MouseHighlightController(grdReport)
                    moMouseHighlight.Highlight = highlight
                    moMouseHighlight.Register()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The row selection setting as the report grid's selection mode.</summary>
        Private Sub UpdateMouseSelect()
            Try
                Select Case moConfig.RowSelectionType
                    Case Config.AnalyzerFormConfig.TypeOfRowSelection.SelectRow : grdReport.SelectionMode = SelectionMode.SingleRow
                    Case Config.AnalyzerFormConfig.TypeOfRowSelection.SelectMultiRow : grdReport.SelectionMode = SelectionMode.MultiRow
                    ' Any other row selection value turns selection off.
                    Case Else : grdReport.SelectionMode = SelectionMode.None
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub moAccountComboController_AccountChanged(ByVal account As Account) Handles moAccountComboController.AccountChanged
            RunReport()
        End Sub

#Region " Settings "
        Public Overrides Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)
            Try
                ' With no node, only the base class settings are saved.
                If poNode Is Nothing Then Return
                ' The config, including its ViewID, is saved first. LoadSettings restores it first
                ' so that it can look up the view.
                ConfigUtil.SaveConfigSettings(moConfig, poNode, False, False, ConfigContext.Default, True)
                Dim tab As DropDownItem = ddTabs.DropDownItem
                If tab IsNot Nothing Then SetAttribute(poNode, cAttrTab, tab.Name)
                Dim account As Account = Nothing
                ' The account attribute is written only while an account is selected in the combo.
                If moAccountComboController.TryGetAccount(account) Then SetAttribute(poNode, cAttrAccount, account.AccountID)
                ' The splitter distance is always written as a plain integer string, which
                ' LoadSettings parses back.
                SetAttribute(poNode, cAttrSplitter, splSplit.SplitterDistance.ToString())
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            Try
                If poNode Is Nothing Then Return
                ' The config must be restored before the view lookup, because the ViewID it holds
                ' selects moViewConfig.
                ConfigUtil.RestoreConfigSettings(moConfig, poNode, False, ConfigContext.Default)
                moViewConfig = Settings.SharedSettingsHost.Instance.PortfolioViews.GetView(moConfig.ViewID)
                Dim tab As String = GetAttribute(poNode, cAttrTab)
                ' A tab name that is empty or no longer exists is ignored, which leaves OnLoad to
                ' select the first tab.
                If Not String.IsNullOrEmpty(tab) AndAlso ddTabs(tab) IsNot Nothing Then ddTabs.SelectItem(tab)
                Dim accountid As String = GetAttribute(poNode, cAttrAccount)
                If Not String.IsNullOrEmpty(accountid) Then moAccountComboController.SelectAccount(accountid)
                Dim splitter As Integer
                If Integer.TryParse(GetAttribute(poNode, cAttrSplitter), splitter) Then
                    ' miInitSplitterDist keeps the saved value even when it is out of range. The
                    ' value is applied only when it lies strictly between 0 and the splitter's
                    ' height, so a saved 450 is skipped when the height is 400.
                    miInitSplitterDist = splitter
                    If splitter > 0 AndAlso splitter < splSplit.Height Then splSplit.SplitterDistance = splitter
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Shared Sub SetAttribute(ByVal node As XmlNode, ByVal name As String, ByVal value As String)
            ' The node must belong to a document. SetNamedItem replaces any attribute with the
            ' same name, so saving twice to the same node keeps one value per name.
            Dim attr As XmlAttribute = node.OwnerDocument.CreateAttribute(name)
            attr.Value = value
            node.Attributes.SetNamedItem(attr)
        End Sub

        Private Shared Function GetAttribute(ByVal node As XmlNode, ByVal name As String) As String
            ' Attributes is Nothing for nodes that are not elements. That case and a missing
            ' attribute both return "", which callers treat as "not saved".
            Dim attr As XmlAttribute = If(node.Attributes Is Nothing, Nothing, node.Attributes(name))
            Return If(attr Is Nothing, "", attr.Value)
        End Function
#End Region

#Region " Menu items "
        Private Sub grdReport_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles grdReport.MouseDown
            ' The hit is recorded on every press, before the context menu opens, so the menu
            ' handlers act on the cell under the right-click.
            moHitInfo = grdReport.ComputeHitInfo(e.Location)
        End Sub

        ''' <summary>The header grows with the tab strip (its tabs' font), so the tabs are not cut off.</summary>
        Private Sub ddTabs_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddTabs.SizeChanged
            ' The header is resized only when its height differs, which avoids a resize loop.
            If pnlHeader.Height <> ddTabs.Height Then pnlHeader.Height = ddTabs.Height
        End Sub

        ''' <summary>The report's menu: the pressed row's market items, the solver leg of its option; the risk settings need an account.</summary>
        Private Sub mnuContext_Opening(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs) Handles mnuContext.Opening
            ShowMarketItems(mnuTradeContract, mnuTradeUnderlying, mnuModelManagement, False)
            ' The solver item appears only when the pressed cell has a solver market.
            mnuAddToSolver.Visible = HitText("MarketID_Solver", False) <> ""
            ' Only the success flag matters here, so Nothing is passed for the account.
            mnuAccountRiskSettings.Visible = moAccountComboController.TryGetAccount(Nothing)
        End Sub

        ''' <summary>The exclusions' menu, for the excluded market pressed; none without one.</summary>
        Private Sub mnuContextEx_Opening(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs) Handles mnuContextEx.Opening
            ' When none of the three items would show, the opening is cancelled so that an empty
            ' menu never appears.
            e.Cancel = Not ShowMarketItems(mnuTradeContractEx, mnuTradeUnderlyingEx, mnuModelManagementEx, True)
        End Sub

        ''' <summary>
        ''' Shows a menu's items for what the pressed row has a market for: trading its contract and its underlying
        ''' (unless the analyzer is view only), its model. True when one shows.
        ''' </summary>
        Private Function ShowMarketItems(ByVal poTrade As ToolStripItem, ByVal poUnderlying As ToolStripItem, ByVal poModel As ToolStripItem, ByVal pbExclusions As Boolean) As Boolean
            Dim lbTrade As Boolean = Not Settings.SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlyAnalyzer
            ' The flags are, in order, trade contract, trade underlying and model. A view-only
            ' analyzer hides the two trade items but still offers the model item.
            Dim lbShown = {lbTrade AndAlso HitText("ContractID_ContractWindow", pbExclusions) <> "", lbTrade AndAlso HitText("UndContractID_ContractWindow", pbExclusions) <> "", HitText("ContractID_ModelBuilder", pbExclusions) <> ""}
            poTrade.Visible = lbShown(0)
            poUnderlying.Visible = lbShown(1)
            poModel.Visible = lbShown(2)
            ' The menu is worth opening if at least one of the three items is visible.
            Return lbShown.Contains(True)
        End Function

        ''' <summary>A named text of the pressed row (of the exclusions grid with pbExclusions), "" when it has none.</summary>
        Private Function HitText(ByVal psName As String, ByVal pbExclusions As Boolean) As String
            Dim lsValue As String = ""
            If moHitInfo Is Nothing OrElse moHitInfo.Row Is Nothing Then Return ""
            ' The Try result is ignored. An unknown name leaves lsValue as "", and the If below
            ' turns a Nothing output into "".
            If pbExclusions Then moAnalysis.TryGetHitTestValuesEx(moHitInfo.Row, moHitInfo.Column, psName, lsValue) Else moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, psName, lsValue)
            Return If(lsValue, "")
        End Function

        Private Sub mnuResizeColumns_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuResizeColumns.Click
            Try
                For Each col As GridColumn In grdReport.Columns
                    ' Only visible columns with a width are resized. The new width fits the
                    ' caption alone plus 12 pixels, with a minimum of 50, so a caption measuring
                    ' 30 pixels gets 50. Cell contents are not measured.
                    If col.Visible AndAlso col.Width > 0 Then col.Width = Math.Max(TextRenderer.MeasureText(col.Caption, grdReport.Font).Width + 12, 50)
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The exclusions grid's contract and underlying menus open a contract window as the report's do.</summary>
        Private Sub mnuTradeContractEx_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTradeContractEx.Click
            OpenContractWindowFromExclusion("ExchangeID_ContractWindow", "ContractID_ContractWindow")
        End Sub

        Private Sub mnuTradeUnderlyingEx_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTradeUnderlyingEx.Click
            OpenContractWindowFromExclusion("UndExchangeID_ContractWindow", "UndContractID_ContractWindow")
        End Sub

        Private Sub OpenContractWindowFromExclusion(ByVal exchangename As String, ByVal contractname As String)
            Try
                Dim account As Account = Nothing
                ' A contract window is opened only for a pressed cell while an account is
                ' selected.
                If moHitInfo Is Nothing OrElse Not moAccountComboController.TryGetAccount(account) Then Return
                Dim exchangeid As String = "", contractid As String = ""
                Dim exchange As Exchange = Nothing, contract As Contract = Nothing, market As Market = Nothing
                moAnalysis.TryGetHitTestValuesEx(moHitInfo.Row, moHitInfo.Column, exchangename, exchangeid)
                moAnalysis.TryGetHitTestValuesEx(moHitInfo.Row, moHitInfo.Column, contractname, contractid)
                ' An empty market id is passed, so the window opens on the contract with no market
                ' and a quantity of 0.
                GetMarketDetails(exchangeid, contractid, "", exchange, contract, market)
                If contract IsNot Nothing Then GlobalCore.NewContractWindow(Nothing, contract, "", account.AccountID, 0, "")
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Shows the selected account's risk settings that the shock impact and risk number use.</summary>
        Private Sub mnuAccountRiskSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAccountRiskSettings.Click
            Try
                Dim account As Account = Nothing
                If Not moAccountComboController.TryGetAccount(account) Then Return
                Dim info As New AccountInfo(account)
                ' Item {2} is a line break between lines. The #,##0 format groups thousands, so
                ' 1234567 shows as 1,234,567.
                Dim text As String = String.Format("{0} ({1}){2}{3}{2}{4}: {5:#,##0}{2}{6}: {7:#,##0}",
                                                   info.AccountNumber, info.AccountName, Environment.NewLine, info.ShockImpactSettingsText,
                                                   ResourceManager.GetResourceString(Me.GetType, "Risk number"), info.NonComparisonRiskNumber,
                                                   ResourceManager.GetResourceString(Me.GetType, "Warning level"), info.ComparisonWarningLevel)
                MessageBox.Show(Me, text, ResourceManager.GetResourceString(Me.GetType, "Account Risk Settings"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>New views are added in the properties popup (views list).</summary>
        Private Sub miAddViewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles miAddViewToolStripMenuItem.Click
            ' Clicking the properties button opens the popup where views are managed.
            btnProperties.PerformClick()
        End Sub
#End Region

    End Class

End Namespace
