' Builds the option strategy solver window and manages the leg editors that make up the strategy
' being priced. The constructor styles the tool strips and then calls Init, which sets button
' visibility by user role, images, tooltips, the grid config context and blank screen text. Legs
' arrive either one market at a time through AddLeg or as a whole saved strategy through
' AddStrategyItem, which clears the window first. Each new editor shares one calculation timer and
' raises Remove and Changed back to this form. ClearAll and Dispose both unhook the four
' StrategyItem events before disposing it, and ClearAll then replaces it with a fresh, re-hooked
' instance.
Imports DALLEDEX.APIPlus.Enums
Imports T4.App
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.OptionSheet

Namespace OptionStrategySolver
Partial Public Class frmOptionStrategySolver
    Inherits frmCore
    Implements T4Grid.Configuration.IConfigHost

    ''' <summary>
    ''' Holds the FuturesPriceCalculationScope, which Init and ClearAll reset to
    ''' DefaultFuturesPriceScope and AddLeg passes to each new editor, and AutoApplyTemplateButton,
    ''' which decides whether AddLeg applies a default template.
    ''' </summary>
    Private moConfig As New Config.OptionStrategySolverConfig
    ''' <summary>
    ''' Editors are kept in the order they were added, so index 0 is the oldest; AddLeg drops that
    ''' one when more than 100 exist.
    ''' </summary>
    Private moLegEditors As Generic.List(Of StrategyLegEditor) = New Generic.List(Of StrategyLegEditor)
    ''' <summary>
    ''' Set at the very start of Dispose, whether or not disposing is True.
    ''' </summary>
    Private mbIsDisposed As Boolean = False
    ''' <summary>
    ''' ClearAll replaces this instance with a new one and attaches its CalculationUpdate, Loaded,
    ''' NewMarketDetails and StrategyMarketDepthUpdate handlers; ClearAll and Dispose detach the
    ''' same four.
    ''' </summary>
    Private moStrategyItem As StrategyItem = New StrategyItem
    ''' <summary>
    ''' One timer, with its interval taken from the shared StrategyCalculationTimer setting, is
    ''' handed to every leg editor's Init. AddLeg and AddStrategyItem start it, and ClearAll and
    ''' Dispose stop it.
    ''' </summary>
    Private moCalculationTimer As OptionSheet.CalculationTimer = New CalculationTimer(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.StrategyCalculationTimer)
    ''' <summary>
    ''' Reset to False by ClearAll, so a cleared window starts without the opposite bias.
    ''' </summary>
    Private mbIsOppositeBias As Boolean = False
    ''' <summary>
    ''' Init uses this as the minimum width of the four tool strips, with a minimum height of 0.
    ''' </summary>
    Dim intToolstripMinSize As Integer = 9999

    ''' <summary>
    ''' MyBase.Dispose sits in the Finally block, so the base form is disposed even if detaching
    ''' handlers or disposing an editor throws.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            mbIsDisposed = True

            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()

                    If moCalculationTimer IsNot Nothing Then
                        moCalculationTimer.Stop()
                        moCalculationTimer.Dispose()
                    End If

                    If moStrategyItem IsNot Nothing Then
                        ' A newly built delegate can be removed here because delegates compare
                        ' equal when their target and method match, so it matches the one ClearAll
                        ' added.
                        RemoveHandler moStrategyItem.CalculationUpdate, New StrategyItem.CalculationUpdateEventHandler(AddressOf moStrategyItem_CalculationUpdate)
                        RemoveHandler moStrategyItem.Loaded, New StrategyItem.LoadedEventHandler(AddressOf moStrategyItem_Loaded)
                        RemoveHandler moStrategyItem.NewMarketDetails, New StrategyItem.NewMarketDetailsEventHandler(AddressOf moStrategyItem_NewMarketDetails)
                        RemoveHandler moStrategyItem.StrategyMarketDepthUpdate, New StrategyItem.StrategyMarketDepthUpdateEventHandler(AddressOf moStrategyItem_StrategyMarketDepthUpdate)
                        moStrategyItem.Dispose()
                        moStrategyItem = Nothing
                    End If

                    If (Me.moLegEditors IsNot Nothing) Then
                        ' Each editor is detached from LegEditor_Remove and LegEditor_Changed
                        ' before it is disposed, so it cannot call back into this disposing form.
                        For Each oEditor As StrategyLegEditor In Me.moLegEditors
                            If (oEditor IsNot Nothing) Then
                                RemoveHandler oEditor.Remove, AddressOf Me.LegEditor_Remove
                                RemoveHandler oEditor.Changed, AddressOf Me.LegEditor_Changed
                                oEditor.Dispose()
                                oEditor = Nothing
                            End If
                        Next oEditor
                    End If
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        ' Passes the window kind and icon to frmCore, which the base form uses to set up this
        ' window.
        MyBase.New(poParams, T4ClientWindow.OptionStrategySolver, IcoResource.IcoOptions)

        Try
            'caution, changing these lines can affect code in designer
            InitializeComponent()

            ' Renderers and sizes are only applied at run time, so the designer still shows the
            ' default look.
            If Not DesignMode Then
                ' Sets the renderer to get rid of extra pixels on the right side and bottom.
                tsSolvedName.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
                tsResults.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
                tsMarket.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
                tsTools.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
                ' The two delta buttons start at zero width with a 20-pixel minimum height.
                btnTheoDelta.MinSize = New Size(0, 20)
                btnTheoDelta.Width = 0
                btnTheoWeightedDelta.MinSize = New Size(0, 20)
                btnTheoWeightedDelta.Width = 0
            End If
            ' Init comes after InitializeComponent because it sets properties on the
            ' designer-created controls.
            Init()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub Init()
        If DesignMode Then Exit Sub
        Try
            ' The Save button is shown only to users in the ANTS1 role.
            If GlobalCore.Host.UserData.InRoleANTS1 Then
                btnSave.Visible = True
            Else
                btnSave.Visible = False
            End If

            btnProperties.ImageResource = PngResource.IconTool
            btnClear.ImageResource = PngResource.IconEdit
            btnClear.DynamicImageMode = DynamicImageMode.HotGray
            btnSave.ImageResource = PngResource.IconSave
            btnBuySell.ImageResource = PngResource.BuySell
            btnSendToQuoteboard.ImageResource = PngResource.arrowup_16

            ' Tooltips are switched off on the ToolTip component and on each strip before
            ' SetAllToolTips runs.
            ttTips.Active = False
            tsTools.ShowItemToolTips = False
            tsResults.ShowItemToolTips = False
            tsMarket.ShowItemToolTips = False
            tsSolvedName.ShowItemToolTips = False

            SetAllToolTips()
            UpdateLayout()

            ' The context must exist before InitConfigEditors registers on it. If the order were
            ' reversed, the call would fail and the exception would only be traced.
            moCContext = New T4Grid.Configuration.ConfigContext

            InitializeScreenText()
            InitConfigEditors()

            'Set sizes
            tsMarket.MinimumSize = New System.Drawing.Size(intToolstripMinSize, 0)
            tsResults.MinimumSize = New System.Drawing.Size(intToolstripMinSize, 0)
            tsSolvedName.MinimumSize = New System.Drawing.Size(intToolstripMinSize, 0)
            tsTools.MinimumSize = New System.Drawing.Size(intToolstripMinSize, 0)
            ' Starts with the configured default scope, so the first leg added uses it.
            moConfig.FuturesPriceCalculationScope = moConfig.DefaultFuturesPriceScope

            Me.MinimumSize = New System.Drawing.Size(300, 150)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub InitConfigEditors()
        Try
            ' Registers a factory under "CommitOnlyNumSpin". Because it is a lambda, each request
            ' builds a new numeric spin editor inside a commit-only container.
            moCContext.RegisterEditor("CommitOnlyNumSpin",
                Function() New T4Grid.Configuration.GridEditors.CommitOnlyEditorContainer(
                    New T4Grid.UserEdit.Editors.NumericSpinEditor(), True))
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub InitializeScreenText()
        Try
            ' Every value field starts blank until a strategy has been calculated.
            Dim lsNull As String = ""
            lblStrategyName.Text = lsNull
            btnTheoPrice.Text = lsNull
            btnBidSize.Text = lsNull
            btnBidPrice.Text = lsNull
            btnOfferPrice.Text = lsNull
            btnOfferSize.Text = lsNull
            btnOfferEdge.Text = lsNull
            btnBidEdge.Text = lsNull
            btnTheoDelta.Text = lsNull
            btnTheoWeightedDelta.Text = lsNull
            lblTheoVega.Text = lsNull
            lblTheoVegaDollars.Text = lsNull
            lblTheoOEV.Text = lsNull
            lblTheoGamma.Text = lsNull
            lblTheoOEG.Text = lsNull
            lblTheoTheta.Text = lsNull
            lblTheoThetaDollars.Text = lsNull
            lblTheoOET.Text = lsNull


            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Option Strategy Solver")
            ' Users in the ANTSAuto2 role get the delta-only hint; everyone else is told that
            ' theoreticals also add a leg.
            If GlobalCore.Host.UserData.InRoleANTSAuto2 Then
                lblNote.Text = ResourceManager.GetResourceString(Me.GetType(), "Press on any delta to add the leg")
            Else
                lblNote.Text = ResourceManager.GetResourceString(Me.GetType(), "Press on any theoretical or delta to add the leg")
            End If
            btnPitTrade.Text = ResourceManager.GetResourceString(Me.GetType(), "Pit")
            UpdateControlFutures()

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub ClearAll()
        Try
            ' The timer is stopped first, so no calculation tick fires while the strategy item and
            ' editors are being torn down.
            If moCalculationTimer IsNot Nothing Then
                moCalculationTimer.Stop()
            End If
            mbIsOppositeBias = False

            If moStrategyItem IsNot Nothing Then
                RemoveHandler moStrategyItem.CalculationUpdate, New StrategyItem.CalculationUpdateEventHandler(AddressOf moStrategyItem_CalculationUpdate)
                RemoveHandler moStrategyItem.Loaded, New StrategyItem.LoadedEventHandler(AddressOf moStrategyItem_Loaded)
                RemoveHandler moStrategyItem.NewMarketDetails, New StrategyItem.NewMarketDetailsEventHandler(AddressOf moStrategyItem_NewMarketDetails)
                RemoveHandler moStrategyItem.StrategyMarketDepthUpdate, New StrategyItem.StrategyMarketDepthUpdateEventHandler(AddressOf moStrategyItem_StrategyMarketDepthUpdate)
                moStrategyItem.Dispose()
            End If

            ' A fresh StrategyItem replaces the disposed one rather than leaving the field empty,
            ' so AddLeg can use it right after a clear.
            moStrategyItem = New StrategyItem
            AddHandler moStrategyItem.CalculationUpdate, New StrategyItem.CalculationUpdateEventHandler(AddressOf moStrategyItem_CalculationUpdate)
            AddHandler moStrategyItem.Loaded, New StrategyItem.LoadedEventHandler(AddressOf moStrategyItem_Loaded)
            AddHandler moStrategyItem.NewMarketDetails, New StrategyItem.NewMarketDetailsEventHandler(AddressOf moStrategyItem_NewMarketDetails)
            AddHandler moStrategyItem.StrategyMarketDepthUpdate, New StrategyItem.StrategyMarketDepthUpdateEventHandler(AddressOf moStrategyItem_StrategyMarketDepthUpdate)

            ' Indexes come from the starting count. With 3 editors, the loop removes index 2, then
            ' 1, then 0, which keeps each index valid if RemoveLegEditor takes the editor out of
            ' the list. With 0 editors the loop does not run.
            Dim liLegEditors As Integer = moLegEditors.Count
            For n As Integer = 1 To liLegEditors
                RemoveLegEditor(moLegEditors(liLegEditors - n), True)
            Next

            moConfig.FuturesPriceCalculationScope = moConfig.DefaultFuturesPriceScope

            UpdateStrategyControls()
            ResetStrategy()
            lblNote.Visible = True
            ' The lower panel, the template buttons and the Clear button are hidden, leaving only
            ' the note that invites the user to add a leg.
            scSplitter.Panel2Collapsed = True
            btnStrategyTemplate1.Visible = False
            btnStrategyTemplate2.Visible = False
            btnClear.Visible = False
            UpdateControlFutures()

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Either adds a new editor for market or, if an editor already holds that same Market object,
    ''' raises its ratio. The legprice, legdelta and buysell values only reach a newly created
    ''' editor.
    ''' </summary>
    Friend Sub AddLeg(ByVal market As Market, legprice As Price?, Optional legdelta As String = "", Optional buysell As BuySell = BuySell.Undefined)
        Try
            Me.Show()
            Me.BringToFront()

            Dim lbUpdateStrategyitem As Boolean = False

            moCalculationTimer.Start()

            'check the legs in the leg editor and adjust the ratio if they are in the same month and are the same type 
            For Each ol As StrategyLegBase In GetEditorLegs()
                ' Is compares object references, so only the identical Market instance counts as a
                ' repeat. For example, a leg at ratio 1 becomes ratio 2, and the CME template
                ' matching the buy and sell legs is then re-applied with the current buy-side
                ' bias.
                If ol.Market Is market Then
                    ol.Ratio += 1
                    Dim templatebase As Templates.StrategyTemplateBase = Nothing
                    Dim legs As List(Of IStrategyLeg) = GetBuySellLegs(GetEditorLegs()).ConvertAll(Of IStrategyLeg)(Function(leg As StrategyLegBase) leg)
                    templatebase = StrategyTemplates.Instance.GetTemplate(legs, StrategyTemplates.TemplateType.CME)
                    If templatebase IsNot Nothing Then
                        templatebase.ApplyStrategy(legs, IsBuySideBiased())
                    End If
                    RefreshEditors()
                    UpdateApplicableTemplateTabs()
                    UpdateStrategyItem()
                    ' The flag skips the new-editor branch, so a repeated market changes only the
                    ' existing leg's ratio.
                    lbUpdateStrategyitem = True
                    Exit For
                End If
            Next

            If lbUpdateStrategyitem = False Then
                ' A strategy that is not custom is reset when an option, option-on-future or
                ' future leg is added, so the new leg starts a new strategy rather than being
                ' appended to a recognised one.
                If moStrategyItem.IsCustomStrategy = False AndAlso (market.ContractType = ContractType.Option OrElse market.ContractType = ContractType.OptionOnFuture OrElse market.ContractType = ContractType.Future) Then
                    ResetStrategy()
                End If

                ' The check runs before the add, so when 101 editors exist the oldest is removed
                ' first. False is passed here, where ClearAll passes True.
                If moLegEditors.Count > 100 Then
                    Dim legEditor As StrategyLegEditor = moLegEditors(0)
                    RemoveLegEditor(legEditor, False)
                End If

                ' A new leg starts at ratio 1, and buysell stays Undefined unless the caller gave
                ' a side.
                Dim loEditor As New StrategyLegEditor(market, buysell, 1, moConfig.FuturesPriceCalculationScope, legprice, legdelta)
                loEditor.Init(moCalculationTimer)
                loEditor.Dock = DockStyle.Top
                AddHandler loEditor.Remove, AddressOf LegEditor_Remove
                AddHandler loEditor.Changed, AddressOf LegEditor_Changed
                moLegEditors.Add(loEditor)
                pnlLegs.Controls.Add(loEditor)
                UpdateGlobalFonts()
                UpdateApplicableTemplateTabs()
                ' A default template is applied only to non-future legs, and only when the config
                ' names a button. Otherwise the strategy item is rebuilt from the editors as they
                ' stand.
                If market.ContractType <> ContractType.Future AndAlso moConfig.AutoApplyTemplateButton <> Config.OptionStrategySolverConfig.DefaultStrategyTemplateButton.Undefined Then ApplyDefaultTemplate() Else UpdateStrategyItem()
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Friend Sub AddStrategyItem(strategyitem As StrategyItem)
        Try
            ' ClearAll runs before the legs are added, so the loaded strategy replaces any legs already
            ' shown instead of adding to them. The window is shown first: the strips' handles are made
            ' early (their items measure text with them), and under Mono a strip that ClearAll hides before
            ' the window exists stays off the window when it is shown again (the bid and offer strip).
            Me.Show()
            Me.ClearAll()
            Me.BringToFront()

            Dim lbUpdateStrategyitem As Boolean = False
            moCalculationTimer.Start()

            Dim loEditor As StrategyLegEditor = Nothing

            Dim legs As List(Of StrategyLegBase) = New List(Of StrategyLegBase)
            ' The loop walks a separate list filled with the strategy's legs rather than
            ' strategyitem.Legs itself.
            legs.AddRange(strategyitem.Legs)

            For Each ostrategyleg As StrategyLegBase In legs
                ' The match is on the exact runtime type, so only StrategyOptionLeg and
                ' StrategyFutureLeg legs are turned into editors, each keeping its saved side,
                ' ratio, futures price scope, price and delta.
                Select Case ostrategyleg.GetType
                    Case GetType(StrategyOptionLeg)
                        With TryCast(ostrategyleg, StrategyOptionLeg)
                            loEditor = New StrategyLegEditor(.Market, .BuySell, .Ratio, .FuturesPriceScope, .LegPrice, .LegDelta)
                        End With
                    Case GetType(StrategyFutureLeg)
                        With TryCast(ostrategyleg, StrategyFutureLeg)
                            loEditor = New StrategyLegEditor(.Market, .BuySell, .Ratio, .FuturesPriceScope, .LegPrice, .LegDelta)
                        End With
                End Select
                If loEditor IsNot Nothing Then
                    loEditor.Init(moCalculationTimer)
                    loEditor.Dock = DockStyle.Top
                    AddHandler loEditor.Remove, AddressOf LegEditor_Remove
                    AddHandler loEditor.Changed, AddressOf LegEditor_Changed
                    moLegEditors.Add(loEditor)
                End If
            Next

            ' All editors are added to the panel in one call after the loop, rather than one at a
            ' time as AddLeg does.
            pnlLegs.Controls.AddRange(moLegEditors.ToArray)

            UpdateApplicableTemplateTabs()
            ' The strategy item is rebuilt from the new editors, and no default template is
            ' applied, so the loaded legs keep their saved ratios and sides.
            UpdateStrategyItem()

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Size and edge buttons autosize from a 20-pixel floor, while the three price buttons use
    ''' conCharactersPerLine as their minimum width.
    ''' </summary>
    Private Sub SetControlsMinWidth()
        btnBidSize.AutoSize = True : btnBidSize.MinimumWidth = 20
        btnOfferSize.AutoSize = True : btnOfferSize.MinimumWidth = 20
        btnBidPrice.AutoSize = True : btnBidPrice.MinimumWidth = conCharactersPerLine
        btnOfferPrice.AutoSize = True : btnOfferPrice.MinimumWidth = conCharactersPerLine
        btnTheoPrice.AutoSize = True : btnTheoPrice.MinimumWidth = conCharactersPerLine
        btnBidEdge.AutoSize = True : btnBidEdge.MinimumWidth = 20
        btnOfferEdge.AutoSize = True : btnOfferEdge.MinimumWidth = 20
    End Sub
    ''' <summary>
    ''' Refreshes the left-hand values, the editors and the tooltips before resizing, so the size is
    ''' worked out from current text. Market depth is redrawn with Nothing rather than a new depth
    ''' update.
    ''' </summary>
    Private Sub DisplayRefresh()
        Try
            UpdateLHS()
            RefreshEditors()
            SetAllToolTips()
            UpdateStrategyControls()
            ' The window grows to hold the strips and the legs (it opened at the settings' size, 110 high
            ' unless a closed solver left another), then the top panel takes its strips.
            SetFormSize()
            SetPanelOneMinSize()
            UpdateStrategyMarketDepthDisplay(Nothing)
            UpdateLayout()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Blanks the calculated values but, unlike InitializeScreenText, leaves the strategy name and
    ''' the bid and offer edge buttons as they are.
    ''' </summary>
    Private Sub ClearLHS()
        Try
            btnTheoPrice.Text = ""
            btnBidSize.Text = ""
            btnBidPrice.Text = ""
            btnOfferPrice.Text = ""
            btnOfferSize.Text = ""
            btnTheoDelta.Text = ""
            btnTheoWeightedDelta.Text = ""
            lblTheoVega.Text = ""
            lblTheoVegaDollars.Text = ""
            lblTheoOEV.Text = ""
            lblTheoGamma.Text = ""
            lblTheoOEG.Text = ""
            lblTheoTheta.Text = ""
            lblTheoThetaDollars.Text = ""
            lblTheoOET.Text = ""
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
End Namespace
