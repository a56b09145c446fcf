' Gives the options analyzer form its print and export split button, its right-click actions, its
' new-window button, its views menu and its part in the configuration system. The split button's
' Tag holds the name of the last chosen export action, and OnToolStripSplitClick switches on that
' name. The right-click handlers read IDs for the cell under the mouse from moAnalysis by key,
' turn them into exchange, contract and market objects with GetMarketDetails, and pass those to
' GlobalCore. PostConfig receives each changed setting and decides whether to redraw, rerun the
' report or reload the analysis.
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports Configuration = DALLEDEX.T4Grid.Configuration

Namespace Portfolio
Partial Public Class frmOptionsAnalyzer
    Inherits frmCore
    Implements Configuration.IConfigHost
    Implements Configuration.IConfigurable

    ''' <summary>
    ''' Lists one item per shared portfolio view. Its items are cleared and rebuilt each time
    ''' ddbViews opens.
    ''' </summary>
    Private WithEvents ddmViews As ToolStripDropDownMenu

#Region "Printing, Save to Excel, PDF, Save to File"
    ''' <summary>
    ''' Handles both the button face and each drop-down item. When an item is clicked, its Name,
    ''' tooltip and image are copied onto the button, so the button face repeats the last action.
    ''' For example, choosing the Excel item sets Tag to "Excel", and a later click on the face
    ''' exports to Excel again. A Tag matching no Case does nothing.
    ''' </summary>
    Private Sub OnToolStripSplitClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim name As String

        ' Any sender other than the split button must be a ToolStripBetterMenuItem for this cast
        ' to work.
        If TypeOf sender Is ToolStripSplitButton = False Then
            Dim obis As ToolStripBetterMenuItem = CType(sender, ToolStripBetterMenuItem)
            Me.tssbPrint.Tag = obis.Name
            Me.tssbPrint.ToolTipText = obis.ToolTipText
            Me.tssbPrint.Image = obis.Image
        End If

        ' Tag is an Object, so this relies on VB's implicit conversion to String. The value must
        ' match both an item Name set in CreateSplitItems and a Case label below.
        name = Me.tssbPrint.Tag

        Select Case name
            Case "Print"
                PrintAnalyzer()
            Case "PDF"
                modGlobal.GridToPDF(Me.grdReport, Me, GetDescription(False, False))
            Case "Copy"
                modGlobal.GridToClipboard(Me.grdReport, Me, GetDescription(False, False), GetDescription(False, False))
            Case "Excel"
                ' The sheet name comes from the selected tab's unchecked text. The file title
                ' comes from the window description.
                Dim sheetName As String = Me.ddTabs.DropDownItem.TextUnChecked
                Dim title As String = GetDescription(False, False)
                OpenXMLUtil.GridToExcel(Me.grdReport, Me, title, sheetName)
        End Select
    End Sub
    ''' <summary>
    ''' Builds the four export items. Each item's Name is the key that OnToolStripSplitClick
    ''' switches on. Clearing first stops a rebuild from doubling the list.
    ''' </summary>
    Private Sub CreateSplitItems()
        Dim b As ToolStripBetterMenuItem

        Try

            tssbPrint.DropDownItems.Clear()

            ' All four items share one 10-point font in the form's own font family.
            Dim div As Font = New Font(Font.FontFamily, 10)

            b = Me.tssbPrint.AddItem(ResourceManager.GetResourceString(Me.GetType, "Print"), PngResource.Print_16x16, AddressOf OnToolStripSplitClick)
            b.Name = "Print"
            b.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print") 'this shows on hover
            b.AutoToolTip = True
            b.ImageScaling = ToolStripItemImageScaling.None
            b.Height = 20
            b.Font = div

            ' This label is a literal string, but its tooltip still goes through ResourceManager
            ' like the others.
            b = Me.tssbPrint.AddItem("Save to PDF", PngResource.PDF_16x16, AddressOf OnToolStripSplitClick)
            b.Name = "PDF"
            b.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save to an Adobe PDF file") 'this shows on hover
            b.AutoToolTip = True
            b.ImageScaling = ToolStripItemImageScaling.None
            b.Height = 20
            b.Font = div

            b = Me.tssbPrint.AddItem(ResourceManager.GetResourceString(Me.GetType, "Copy to clipboard"), PngResource.Copy_16x16, AddressOf OnToolStripSplitClick)
            b.Name = "Copy"
            b.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Copy to the clipboard") 'this shows on hover
            b.AutoToolTip = True
            b.ImageScaling = ToolStripItemImageScaling.None
            b.Height = 20
            b.Font = div

            b = Me.tssbPrint.AddItem(ResourceManager.GetResourceString(Me.GetType, "Save to Excel"), PngResource.Excel_16x16, AddressOf OnToolStripSplitClick)
            b.Name = "Excel"
            b.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save to an Excel spreadsheet file") 'this shows on hover
            b.AutoToolTip = True
            b.ImageScaling = ToolStripItemImageScaling.None
            b.Height = 20
            b.Font = div

            ' The face image and the "Print" Tag below are set up front, so clicking the face
            ' before any item is chosen runs Print.
            Me.tssbPrint.ImageResource = PngResource.Print_16x16

            'now we need to update the tooltip and do whatever as we did in the onhover so that we 
            'do not have to wait for the first hover.....for it to be right.....
            Me.tssbPrint.Tag = "Print"
            Me.tssbPrint.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
            b.AutoToolTip = True

            ' Button-face clicks use the same handler. Here the sender is the split button itself,
            ' so no item data is copied and the stored Tag decides the action.
            AddHandler Me.tssbPrint.ButtonClick, AddressOf OnToolStripSplitClick

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#Region "Market Menu Items"
    ''' <summary>
    ''' Opens a contract window for the instrument under the clicked cell, using the selected
    ''' account and the signed hedge quantity. It exits quietly when there is no hit info or no
    ''' account is selected.
    ''' </summary>
    Private Sub mnuTradeContract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTradeContract.Click
        Try

            Dim account As APIPlus.Account = Nothing

            If Me.moHitInfo Is Nothing OrElse Me.moAccountComboController.TryGetAccount(account) = False Then Exit Sub

            Dim exchangeid As String = "", contractid As String = "", marketid As String = ""
            Dim exchange As APIPlus.Exchange = Nothing, contract As APIPlus.Contract = Nothing, market As APIPlus.Market = Nothing

            Dim qty As Integer = GetHedgeQuantityFromHitInfo(Me.moHitInfo)

            ' The Boolean results are ignored. A key the analysis lacks leaves its ID at the empty
            ' string it was declared with.
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "ExchangeID_ContractWindow", exchangeid)
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "ContractID_ContractWindow", contractid)
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "MarketID_ContractWindow", marketid)

            GetMarketDetails(exchangeid, contractid, marketid, exchange, contract, market)

            ' If no market resolves, the window still opens, with an empty market ID and whatever
            ' contract was found, which may be Nothing.
            If market Is Nothing = False Then
                Call GlobalCore.NewContractWindow(Nothing, contract, market.MarketID, account.AccountID, qty, "")
            Else
                Call GlobalCore.NewContractWindow(Nothing, contract, "", account.AccountID, qty, "")
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Works like the contract handler, but reads the underlying's IDs ("Und" keys) and makes the
    ''' quantity positive. For example, a hedge of -12 becomes 12.
    ''' </summary>
    Private Sub mnuTradeUnderlying_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTradeUnderlying.Click
        Try

            Dim account As APIPlus.Account = Nothing

            If Me.moHitInfo Is Nothing OrElse Me.moAccountComboController.TryGetAccount(account) = False Then Exit Sub

            Dim exchangeid As String = "", contractid As String = "", marketid As String = ""
            Dim exchange As APIPlus.Exchange = Nothing, contract As APIPlus.Contract = Nothing, market As APIPlus.Market = Nothing

            Dim qty As Integer = Math.Abs(GetHedgeQuantityFromHitInfo(Me.moHitInfo))

            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "UndExchangeID_ContractWindow", exchangeid)
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "UndContractID_ContractWindow", contractid)
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "UndMarketID_ContractWindow", marketid)

            GetMarketDetails(exchangeid, contractid, marketid, exchange, contract, market)

            If market Is Nothing = False Then
                Call GlobalCore.NewContractWindow(Nothing, contract, market.MarketID, account.AccountID, qty, "")
            Else
                Call GlobalCore.NewContractWindow(Nothing, contract, "", account.AccountID, qty, "")
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the strategy solver dialog only when a market resolves and its contract type maps to
    ''' OptionsOnFutures. Otherwise the click does nothing.
    ''' </summary>
    Private Sub mnuAddtoSolver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddToSolver.Click
        Try
            If Me.moHitInfo Is Nothing = False Then

                Dim exchangeid As String = "", contractid As String = "", marketid As String = ""
                Dim exchange As APIPlus.Exchange = Nothing, contract As APIPlus.Contract = Nothing, market As APIPlus.Market = Nothing

                Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "ExchangeID_Solver", exchangeid)
                Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "ContractID_Solver", contractid)
                Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "MarketID_Solver", marketid)

                GetMarketDetails(exchangeid, contractid, marketid, exchange, contract, market)

                Dim _qty As Integer = GetHedgeQuantityFromHitInfo(Me.moHitInfo)

                If market Is Nothing = False Then
                    ' GetFutureOption classifies the market by its ContractType. Only the
                    ' OptionsOnFutures result leads to an action below.
                    Dim FutOptionType As OptionsMath.FutureOptionType = OptionsMath.Util.Modeling.GetFutureOption(market.ContractType)

                    If FutOptionType = OptionsMath.FutureOptionType.OptionsOnFutures Then
                        Call GlobalCore.OptionStrategySolverDialog(market)
                    End If

                End If

            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the model builder for the contract and expiry under the clicked cell. Unlike the trade
    ''' handlers, it reads moHitInfo without a Nothing check, so it expects a hit to be recorded
    ''' first.
    ''' </summary>
    Private Sub mnuModelManagement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuModelManagement.Click
        Try
            Dim exchangeid As String = "", contractid As String = "", marketid As String = "", expiry As Integer
            Dim exchange As APIPlus.Exchange = Nothing, contract As APIPlus.Contract = Nothing, market As APIPlus.Market = Nothing

            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "ExchangeID_ModelBuilder", exchangeid)
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "ContractID_ModelBuilder", contractid)
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "MarketID_ModelBuilder", marketid)
            ' Expiry is an Integer. If the key is not found, it stays at its default of 0.
            Me.moAnalysis.TryGetHitTestValues(Me.moHitInfo.Row, Me.moHitInfo.Column, "Expiry_ModelBuilder", expiry)

            GetMarketDetails(exchangeid, contractid, marketid, exchange, contract, market)

            Call GlobalCore.NewModelBuilder(contract, expiry, ProfileUseType.ModelBuilder)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as mnuModelManagement_Click, but it reads through TryGetHitTestValuesEx with the
    ''' same keys.
    ''' </summary>
    Private Sub mnuModelManagementEx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuModelManagementEx.Click
        Try
            Dim exchangeid As String = "", contractid As String = "", marketid As String = "", expiry As Integer
            Dim exchange As APIPlus.Exchange = Nothing, contract As APIPlus.Contract = Nothing, market As APIPlus.Market = Nothing

            Me.moAnalysis.TryGetHitTestValuesEx(Me.moHitInfo.Row, Me.moHitInfo.Column, "ExchangeID_ModelBuilder", exchangeid)
            Me.moAnalysis.TryGetHitTestValuesEx(Me.moHitInfo.Row, Me.moHitInfo.Column, "ContractID_ModelBuilder", contractid)
            Me.moAnalysis.TryGetHitTestValuesEx(Me.moHitInfo.Row, Me.moHitInfo.Column, "MarketID_ModelBuilder", marketid)
            Me.moAnalysis.TryGetHitTestValuesEx(Me.moHitInfo.Row, Me.moHitInfo.Column, "Expiry_ModelBuilder", expiry)

            GetMarketDetails(exchangeid, contractid, marketid, exchange, contract, market)
            Call GlobalCore.NewModelBuilder(contract, expiry, ProfileUseType.ModelBuilder)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region


#Region "Create new window splitbutton"
    ''' <summary>
    ''' For the solver and saved-strategy windows it simply asks GlobalCore to open them. For a new
    ''' portfolio analyzer, it first writes this form's settings into an "OptionAnalyzerSettings"
    ''' node, so the new window starts as a copy, together with the selected account.
    ''' </summary>
    Private Sub wsbNew_WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
        Try
            Select Case e.Window
                Case T4ClientWindow.OptionStrategySolver
                    GlobalCore.OptionStrategySolverShow(False)
                Case T4ClientWindow.OptionSavedStrategy
                    GlobalCore.NewOptionSavedStrategyWindow(Nothing)
                Case T4ClientWindow.PortfolioAnalyzer
                    Dim _xml As New XmlDocument()
                    Dim doc As XmlNode = _xml.CreateNode(XmlNodeType.Element, "OptionAnalyzerSettings", "")
                    SaveSettings(doc, False)

                    Dim account As APIPlus.Account = Nothing

                    ' If no account is selected, no analyzer window is opened.
                    If Me.moAccountComboController.TryGetAccount(account) = True Then
                        Call GlobalCore.NewPortfolioAnalyzerWindow(doc, account)
                    End If

            End Select

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub ShowWindowMenus()
        ' Must be called on the UI thread. On any other thread it throws instead of touching the
        ' control.
        If InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

        ' The flags are combined with Or to offer three window types. The next line makes the
        ' portfolio analyzer the default.
        wsbNew.ShowWindowMenus(T4ClientWindow.OptionStrategySolver Or T4ClientWindow.OptionSavedStrategy Or T4ClientWindow.PortfolioAnalyzer, Nothing, Nothing)
        wsbNew.DefaultWindowMenu = T4ClientWindow.PortfolioAnalyzer
    End Sub

#End Region

#Region "ddm of Views"
    'this is for the views split item..
    Private Sub ViewsToolStripDropDownButton_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles ddbViews.DropDownOpening
        ' Called on every opening, so the menu always reflects the current shared view list. Each
        ' item's Tag holds the view's ObjectId.
        Try

            Me.ddmViews.Items.Clear()
            For Each itm As Config.ViewConfig In T4Screen2.Settings.SharedSettingsHost.Instance.PortfolioViews
                Dim tsbmi As New ToolStripBetterMenuItem(itm.ViewName, Nothing, String.Empty)
                tsbmi.Tag = itm.ObjectId
                ' The lambda looks the view up again by ID when clicked, so it uses the shared
                ' list as it is at click time. It then stores the view, updates the title, reruns
                ' the report and refreshes the display.
                AddHandler tsbmi.Click, Sub(s1 As Object, e1 As EventArgs)
                                            Dim item As ToolStripBetterMenuItem = TryCast(s1, ToolStripBetterMenuItem)
                                            If item IsNot Nothing Then
                                                Dim viewid As String = item.Tag.ToString
                                                Dim view As Config.ViewConfig = T4Screen2.Settings.SharedSettingsHost.Instance.PortfolioViews.GetView(viewid)
                                                If view IsNot Nothing AndAlso view.ObjectId = viewid Then
                                                    Me.moConfig.ViewID = view.ObjectId
                                                    Me.moViewConfig = view
                                                    Me.Text = GetDescription(True, False)
                                                    RunReport()
                                                    DisplayRefresh()
                                                End If
                                            End If
                                        End Sub
                Me.ddmViews.Items.Add(tsbmi)
            Next
            ' Bolds the first item whose Tag equals both the configured ViewID and the loaded
            ' view's ObjectId. Object.Equals compares the string IDs by value. For example, if
            ' both IDs are "A", item "A" is bolded; if they differ, no item is bolded.
            For Each tsbmi As ToolStripBetterMenuItem In Me.ddmViews.Items
                If Object.Equals(Me.moConfig.ViewID, tsbmi.Tag) Then
                    If Object.Equals(Me.moViewConfig.ObjectId, tsbmi.Tag) Then
                        With tsbmi
                            .Font = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
                        End With
                        Exit For
                    End If
                End If
            Next

            SetToolTipsForTSViews()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shown as a button by the configuration builder, because GetConfigurationParameters adds this
    ''' form as a component. Restorable is False.
    ''' </summary>
    <Configuration.PropertyConfigAttribute("Layout", "Sets the default window.", Restorable:=False)>
    Public ReadOnly Property DefaultWindow As Configuration.ButtonValue
        Get
            Return Me.mDefaultButtonValue
        End Get
    End Property
    <Configuration.PropertyConfigAttribute("Save", "Saves a copy of the window settings.", Restorable:=False)>
    Public ReadOnly Property NewSaveCopy As Configuration.ButtonValue
        Get
            Return Me.mDefaultSaveCopyValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the same context object that GetConfigurationParameters hands to ConfigBuilder.
    ''' </summary>
    Public ReadOnly Property ConfigContext As T4Grid.Configuration.ConfigContext Implements Configuration.IConfigHost.ConfigContext
        Get
            Return moCContext
        End Get
    End Property

    Public Event ConfigurationChanged As System.EventHandler(Of Configuration.ConfigChangedEventArgs) Implements Configuration.IConfigHost.ConfigurationChanged

    ''' <summary>
    ''' Collects the parameters from this form's attributed properties and from moConfig. If adding
    ''' fails, the error is traced and whatever the builder already holds is still returned.
    ''' </summary>
    Public Function GetConfigurationParameters() As System.Collections.Generic.IEnumerable(Of Configuration.ConfigParameter) Implements Configuration.IConfigHost.GetConfigurationParameters
        Dim _config As New Configuration.ConfigBuilder(Me, Me.moCContext)
        Try
            _config.AddComponent(Me)
            _config.AddComponent(moConfig)
        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionsAnalyzer.GetConfigurationParameters(), Error: {0}", ex)
        End Try

        Return _config
    End Function

    ''' <summary>
    ''' Does nothing when the value did not change. The what-if parameters count only while
    ''' ApplyWhatIf is on. For example, changing WhatIfDTE with ApplyWhatIf off causes no rerun, but
    ''' toggling ApplyWhatIf itself always does.
    ''' </summary>
    Public Sub PostConfig(ByVal e As Configuration.PostConfigArgs) Implements Configuration.IConfigHost.PostConfig

        If e.NewValue.Equals(e.OldValue) = False Then

            If e.Parameter.ParamId = "ApplyWeight" OrElse e.Parameter.ParamId = "ApplyWhatIf" OrElse
                (Me.moConfig.ApplyWhatIf AndAlso (e.Parameter.ParamId = "WhatIfVolatility" OrElse e.Parameter.ParamId = "WhatIfDTE" OrElse e.Parameter.ParamId = "WhatIfSlideIncrementFactor" OrElse
                    e.Parameter.ParamId = "WhatIfMinDTEToAnalyze" OrElse e.Parameter.ParamId = "WhatIfVolatilityIsPercentage")) OrElse
                (e.Parameter.ParamId = "StepIntervalOverrideType" OrElse e.Parameter.ParamId = "StepIntervalOverridePercentageAmount" OrElse e.Parameter.ParamId = "AnalyzerSeriesGroup" OrElse
                    e.Parameter.ParamId = "HideCSRNet" OrElse e.Parameter.ParamId = "HideCSRContract" OrElse e.Parameter.ParamId = "HideCSRContractMonth" OrElse e.Parameter.ParamId = "HideCSRMonth" OrElse
                    e.Parameter.ParamId = "PEShockMatrixOverrideType" OrElse e.Parameter.ParamId = "PEShockMatrixVolatility") OrElse
                e.Parameter.ParamId = "PEShockImpactOverrideType" Then

                DisplayRefresh()
                RunReport()
            End If

            ' This setting only needs a redraw; the report is not rerun.
            If e.Parameter.ParamId = "DisableLiveMarketUpdates" Then
                DisplayRefresh()
            End If

            If e.Parameter.ParamId = "TradeDataType" OrElse e.Parameter.ParamId = "AnalyzerMode" Then
                'Once we change the analyzer mode, we need to reload the Analysis and continue..
                DisplayRefresh()
                ' The analysis is reloaded with both grids and the current config before
                ' RunReport, so the rerun uses the new mode or trade data type.
                Call moAnalysis.Load(Me.grdReport, Me.grdExclusions, Me.moConfig)
                RunReport()
            End If

            If e.Parameter.ParamId = "ApplyExpandedToolbar" Then
                SetExpandControlsOnToolStrip()
            End If
            If e.Parameter.ParamId = "CrosshairType" Then
                UpdateMouseOverHighlighting()
            End If
            If e.Parameter.ParamId = "RowSelectionType" Then
                UpdateMouseSelect()
            End If

        End If
    End Sub
    ''' <summary>
    ''' The body is empty, so calling this does not raise ConfigurationChanged.
    ''' </summary>
    Public Sub RaiseConfigChanged() Implements Configuration.IConfigHost.RaiseConfigChanged

    End Sub

    ''' <summary>
    ''' Returns 0 unless the global click-trading settings allow filling in the hedge quantity and
    ''' the clicked cell is in the "Delta" row with SlideResults attached. The column's Tag is the
    ''' slide ID used to pick the delta value.
    ''' </summary>
    Private Function GetHedgeQuantityFromHitInfo(ByVal hitinfo As T4Grid.HitInfo) As Integer

        Dim qty As Integer = 0
        Dim roundqty As Double = 1

        Try

            If T4Screen2.Settings.SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.DisablePopulateWithHedgeQuantity = False Then
                If Me.moHitInfo Is Nothing = False AndAlso Me.moHitInfo.Row Is Nothing = False Then

                    Dim _rowname As String = ""
                    Dim _sr As New Portfolio.Reports.SlideResults

                    If Me.moAnalysis.TryGetHitTestValues(hitinfo.Row, hitinfo.Column, "RowName", _rowname) AndAlso _rowname = "Delta" AndAlso
                        Me.moAnalysis.TryGetHitTestValues(hitinfo.Row, hitinfo.Column, "SlideResults", _sr) Then

                        Dim slideid As New Nullable(Of Integer)
                        Dim slideValue As New Nullable(Of Double)

                        If _rowname = "Delta" AndAlso hitinfo.Column Is Nothing = False AndAlso hitinfo.Column.Tag Is Nothing = False Then
                            ' DirectCast needs the column Tag to be a boxed Integer. Any other
                            ' type throws, the Catch traces it, and the result is 0.
                            slideid = DirectCast(hitinfo.Column.Tag, Integer)
                            _sr.TryGetValue("Delta", slideid, slideValue)
                        End If

                        ' Math.Round with no mode set uses banker's rounding. For example, 2.5
                        ' gives 2, 3.5 gives 4, and -12.6 gives -13.
                        If slideValue.HasValue Then
                            If Me.moConfig.ApplyWeight = True Then
                                qty = CInt(Math.Round(slideValue.Value / roundqty, 0))
                            Else
                                qty = CInt(Math.Round(slideValue.Value, 0))
                            End If
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return qty

    End Function

    ''' <summary>
    ''' Resolves the objects in the order exchange, then contract, then market, and stops at the
    ''' first level that is Nothing. Later outputs keep the values the caller passed in, which is
    ''' Nothing at every call site here. Exceptions are traced, and any outputs already set are
    ''' kept.
    ''' </summary>
    Private Sub GetMarketDetails(ByRef exchangeid As String, ByVal contractid As String, ByVal marketid As String,
            ByRef exchange As APIPlus.Exchange, ByRef contract As APIPlus.Contract, ByRef market As APIPlus.Market)

        Try
            exchange = GlobalCore.Host.MarketData.Exchanges(exchangeid)

            If exchange Is Nothing = False Then
                contract = exchange.Contracts(contractid)

                If contract Is Nothing = False Then
                    market = contract.Markets(marketid)
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' ObjectName, ObjectId and Category identify the form to the configuration system. The ID
    ''' comes from mConfigId.
    ''' </summary>
    Public ReadOnly Property ObjectName As String Implements Configuration.IConfigurable.ObjectName
        Get
            Return "Save as Default & Copy"
        End Get
    End Property

    Public ReadOnly Property ObjectId As String Implements Configuration.IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property Category As String Implements Configuration.IConfigurable.Category
        Get
            Return "General"
        End Get
    End Property

    ''' <summary>
    ''' The function has no Return, so VB returns the default False for every property name.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements Configuration.IConfigurable.FilterProperty

    End Function

    ''' <summary>
    ''' Reports every property as enabled.
    ''' </summary>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements Configuration.IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Runs on every resize of tsTools. Each item whose height differs is set to the toolstrip's
    ''' height.
    ''' </summary>
    Private Sub tsTools_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tsTools.SizeChanged
        'last resort: toolstrip item height must always match toolstrip height
        For Each itm As ToolStripItem In Me.tsTools.Items
            If itm.Height <> Me.tsTools.Height Then itm.Height = Me.tsTools.Height
        Next
    End Sub
End Class
End Namespace
