' Keeps the option strategy solver window's controls, sizes and saved settings in step with the
' current strategy and its leg editors. The leg editors hold the legs. GetEditorLegs collects
' them, GetBuySellLegs drops legs with no side, and UpdateStrategyItem rebuilds the strategy item
' from what remains, so the template, removal and reset paths all end by calling it.
' UpdateStrategyControls then shows or hides toolbars and buttons from the strategy's validity and
' from the config flags. SetFormSize and SetPanelOneMinSize derive minimum sizes from the visible
' toolbar items and the widest editor, and OnLoad loads the shared config before it restores the
' saved height, width and splitter distance.
#Region " Imports "

Imports DALLEDEX.OptionsMath.Util
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.OptionStrategySolver.Config
Imports DALLEDEX.T4Screen2.OptionStrategies.Greeks
Imports DALLEDEX.T4Screen2.OptionStrategies.Exposure
Imports DALLEDEX.T4Screen2.OptionStrategies.DepthIntegration
Imports DALLEDEX.T4Grid.Configuration

#End Region
Namespace OptionStrategySolver
Partial Public Class frmOptionStrategySolver
    Inherits frmCore
    Implements IConfigHost


#Region " Methods "

#Region " Controls "

    ''' <summary>
    ''' The results, name and market strips follow IsValid, and so do the pit trade, futures, save
    ''' and request-for-quote buttons. The bid and ask price, size and edge buttons follow their own
    ''' config flags. While no strategy item exists, nothing in the first block runs, but the clear
    ''' button is still set from the editor count. Any exception is traced rather than raised, so
    ''' the toolbar can be left partly updated.
    ''' </summary>
    Public Sub UpdateStrategyControls()
        Try

            If moStrategyItem IsNot Nothing Then
                Dim llResultsAvailable = moStrategyItem.IsValid()
                tsResults.Visible = llResultsAvailable
                tsSolvedName.Visible = llResultsAvailable
                tsMarket.Visible = llResultsAvailable
                'We are using anchor none throughout the solver, through which location is not impacted with the width, that is why click on buy sell button was shifted to left. Center alignment is set so that button text is displayed at center.
                btnBuySell.TextAlign = ContentAlignment.MiddleCenter

                ' The classic theme leaves the button's fore color to the theme. Other themes tint
                ' its image and text with the bid or offer font color, depending on the strategy's
                ' buy-side bias.
                If Theme.Instance.IsClassicTheme Then
                    btnBuySell.DynamicImageMode = DynamicImageMode.None
                    btnBuySell.ForeColorThemeOverride = Color.Empty
                Else
                    btnBuySell.DynamicImageMode = DynamicImageMode.DynamicForeColor

                    If moStrategyItem.IsBuySideBias() Then
                        btnBuySell.ForeColorThemeOverride = Theme.Instance.Styles.BidDisplay.FontColor
                    Else
                        btnBuySell.ForeColorThemeOverride = Theme.Instance.Styles.OfferDisplay.FontColor
                    End If

                End If


                ' The back color follows the same bias in every theme: bid colors for a buy-side
                ' bias, offer colors otherwise.
                If moStrategyItem.IsBuySideBias() Then

                    btnBuySell.BackColorDynamic = Theme.Instance.Styles.BidDisplay.BackColor
                Else

                    btnBuySell.BackColorDynamic = Theme.Instance.Styles.OfferDisplay.BackColor
                End If

                ' With no leg editors the buy/sell button is hidden and the opposite-bias flag is
                ' reset to False.
                If moLegEditors.Count <= 0 Then
                    btnBuySell.Visible = False
                    mbIsOppositeBias = False
                Else
                    btnBuySell.Visible = True
                End If

                btnPitTrade.Visible = llResultsAvailable
                btnControlFutures.Visible = llResultsAvailable
                btnSave.Visible = llResultsAvailable
                btnTheoPrice.Visible = True

                btnBidPrice.Visible = moConfig.ShowBidAskPrice
                btnOfferPrice.Visible = moConfig.ShowBidAskPrice

                btnBidSize.Visible = moConfig.ShowBidAskSize
                btnOfferSize.Visible = moConfig.ShowBidAskSize

                btnBidEdge.Visible = moConfig.ShowBidAskEdge
                btnOfferEdge.Visible = moConfig.ShowBidAskEdge

                btnRFQ.Visible = llResultsAvailable
                btnRFQ.Enabled = True

                ' The quoteboard button is enabled only when the strategy resolves to a market,
                ' whether or not its results are valid.
                If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Market IsNot Nothing Then
                    btnSendToQuoteboard.Enabled = True
                Else
                    btnSendToQuoteboard.Enabled = False
                End If
            End If

            If moLegEditors.Count > 0 Then
                btnClear.Visible = True
            Else
                btnClear.Visible = False
            End If

        Catch lex As Exception
            modTrace.TraceException(TraceLevel.Error, lex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended while each editor refreshes, so pending layout is not performed between
    ''' editors. The Finally resumes layout even if an editor throws.
    ''' </summary>
    Private Sub RefreshEditors()

        Try
            SuspendLayout()
            If moLegEditors IsNot Nothing Then
                For Each editor In moLegEditors
                    editor.Refresh()
                Next
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally

            ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Computes a window size from the content. In the vertical layout the width is the larger of
    ''' the toolbar and editor widths, and the height allows two toolbar stacks. In other layouts
    ''' the two widths add side by side, and one toolbar stack sets the height. Without allowshrink
    ''' the current size is only grown to these minimums; with it, the window is set exactly to
    ''' them.
    ''' </summary>
    Private Sub SetFormSize(Optional ByRef allowshrink As Boolean = False)
        ' This is the difference between the outer and client widths, an allowance for the border;
        ' it is added to both the minimum width and the minimum height.
        Dim llClientToParentWidthOffset = Me.Width - Me.DisplayRectangle.Width
        Dim llCaptionSize = SystemInformation.CaptionHeight

        Select Case moConfig.Layout
            Case OptionStrategySolverConfig.SolverLayout.Vertical

                Dim llStandardWidth = Me.Width
                Dim llStandardHeight = Me.Height
                ' For example, toolbars 300 wide, a widest editor of 420 and an offset of 16 give
                ' a minimum width of 436 here, whereas the side-by-side branch below would give
                ' 300 + 420 + 16 = 736.
                Dim llMinWidth = Math.Max(GetToolbarsWidth(), GetLegEditorWidth()) + llClientToParentWidthOffset
                Dim llMinHeight = (GetToolbarsHeight * 2) + llCaptionSize + llClientToParentWidthOffset
                If Not allowshrink Then
                    If llStandardWidth <= llMinWidth Then
                        llStandardWidth = llMinWidth
                    End If
                    If llStandardHeight <= llMinHeight Then
                        llStandardHeight = llMinHeight
                    End If
                Else
                    llStandardWidth = llMinWidth
                    llStandardHeight = llMinHeight
                End If
                Me.Size = New Size(llStandardWidth, llStandardHeight)
            Case Else

                Dim llStandardWidth = Me.Width
                Dim llStandardHeight = Me.Height
                Dim llMinWidth = GetToolbarsWidth() + GetLegEditorWidth() + llClientToParentWidthOffset
                Dim llMinHeight = GetToolbarsHeight() + llCaptionSize + llClientToParentWidthOffset
                If Not allowshrink Then
                    If llStandardWidth <= llMinWidth Then
                        llStandardWidth = llMinWidth
                    End If
                    If llStandardHeight <= llMinHeight Then
                        llStandardHeight = llMinHeight
                    End If
                Else
                    llStandardWidth = llMinWidth
                    llStandardHeight = llMinHeight
                End If
                Me.Size = New Size(llStandardWidth, llStandardHeight)
        End Select

        ' These are read back after the assignment, so the config holds the size the window
        ' actually took, which the window may have adjusted.
        moConfig.OrginalHeight = Me.Height
        moConfig.OrginalWidth = Me.Width

    End Sub

    ''' <summary>
    ''' The first panel's minimum is the space the toolbars need along the split direction: their
    ''' stacked height in the vertical layout, otherwise the widest toolbar row. The 20 is only an
    ''' initial value, since both branches overwrite it.
    ''' </summary>
    Private Sub SetPanelOneMinSize()
        Dim llMin As Integer = 20
        Select Case moConfig.Layout

            Case OptionStrategySolverConfig.SolverLayout.Vertical

                llMin = GetToolbarsHeight()

            Case Else

                llMin = GetToolbarsWidth()

        End Select
        scSplitter.Panel1MinSize = llMin
        ' The splitter moves to the new least size, as far as the window lets it (Mono's SplitContainer
        ' keeps it where it was: the strips below it, the strategy's bid and offer first, were cut off).
        If scSplitter.SplitterDistance < llMin Then scSplitter.SplitterDistance = llMin
        ' This is recorded so OnLoad can restore it; SaveSettings also rereads the minimum from
        ' the splitter itself.
        moConfig.OrginalPanel1MinSize = llMin
    End Sub

    ''' <summary>
    ''' Applies the template stored in the first template button's Tag to the current editor legs,
    ''' using the window's current bias. The legs are cast one by one to IStrategyLeg, so the
    ''' template works on the same leg objects the editors hold. The editors are then refreshed to
    ''' show the changes, and the strategy item is rebuilt from them. If the Tag is empty or is not
    ''' a template, nothing happens.
    ''' </summary>
    Private Sub ApplyTemplateInButton1()
        Try
            'below code is used only when a strategy is applied from some existing strategy or from button1.
            Dim lsm = TryCast(btnStrategyTemplate1.Tag, Templates.StrategyTemplateBase)
            If lsm IsNot Nothing Then
                Dim legs = GetEditorLegs()
                Dim lplegs = legs.ConvertAll(Of IStrategyLeg)(Function(leg) DirectCast(leg, IStrategyLeg))
                lsm.ApplyStrategy(lplegs, IsBuySideBiased())
                RefreshEditors()
                UpdateStrategyItem()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as ApplyTemplateInButton1, but reads the template from the second
    ''' button's Tag.
    ''' </summary>
    Private Sub ApplyTemplateInButton2()

        Try
            'below code is used only when a strategy is applied from some existing strategy or from button2.
            Dim lsm = TryCast(btnStrategyTemplate2.Tag, Templates.StrategyTemplateBase)
            If lsm IsNot Nothing Then
                Dim legs = GetEditorLegs()
                Dim lplegs = legs.ConvertAll(Of IStrategyLeg)(Function(leg) DirectCast(leg, IStrategyLeg))
                lsm.ApplyStrategy(lplegs, IsBuySideBiased())
                RefreshEditors()
                UpdateStrategyItem()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Picks which template button to apply from the config; any other setting value applies no
    ''' template.
    ''' </summary>
    Private Sub ApplyDefaultTemplate()
        Try
            If moConfig.AutoApplyTemplateButton = OptionStrategySolverConfig.DefaultStrategyTemplateButton.StrategyTemplate1 Then
                ApplyTemplateInButton1()
            ElseIf moConfig.AutoApplyTemplateButton = OptionStrategySolverConfig.DefaultStrategyTemplateButton.StrategyTemplate2 Then
                ApplyTemplateInButton2()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a futures leg that offsets the strategy's delta, after a confirmation unless confirms
    ''' are disabled. The future is the underlying of the first leg, which must be an option leg. A
    ''' positive delta sells the future and a negative one buys it. A zero or missing delta fails
    ''' both tests and leaves the strategy unchanged.
    ''' </summary>
    Private Sub CoverStrategy()

        Dim blnGo = True

        If Not moConfig.DisableConfirms Then blnGo = Dialogs.Confirm(Me,
                 "Cover strategy with future leg?",
                 "Created Covered Strategy", False, False, False, False, -1)

        If blnGo Then
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Legs.Count > 0 AndAlso TypeOf moStrategyItem.Legs(0) Is StrategyOptionLeg Then

                Dim loLeg = TryCast(moStrategyItem.Legs(0), StrategyOptionLeg)
                Dim loFuture = loLeg.Market.Underlying
                Dim lnBuySell As BuySell
                If moStrategyItem.Delta > 0 Then
                    lnBuySell = BuySell.Sell
                ElseIf moStrategyItem.Delta < 0 Then
                    lnBuySell = BuySell.Buy
                Else
                    Exit Sub
                End If

                ' The hedge ratio is the absolute delta, capped at 100 and shown with two
                ' decimals. A delta of -37.456 gives "37.46" and 250 gives "100.00".
                Dim lsRatio = String.Format("{0:0.00}", Math.Min(100, Math.Abs(moStrategyItem.Delta.GetValueOrDefault())))

                ' The leg's at-the-money cash value is converted to a price of the future and
                ' rounded away from zero using the future's own price rules. A missing value is
                ' treated as 0.
                Dim loStrikePrice As New Nullable(Of Price)(
                        Price.FromCash(loFuture, CDec(loLeg.AtTheMoneyCash.GetValueOrDefault())).RoundAwayFromZero(loFuture))

                AddLeg(loFuture, loStrikePrice, lsRatio, lnBuySell)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The strategy item is replaced rather than edited. Handlers are detached from the old item
    ''' before it is disposed, so its later events do not reach this form. They are attached to the
    ''' new item before Init, so its first updates are received. Only legs with a buy or sell side
    ''' are added.
    ''' </summary>
    Private Sub UpdateStrategyItem()

        Try


            If moStrategyItem IsNot Nothing Then

                RemoveHandler moStrategyItem.CalculationUpdate, AddressOf moStrategyItem_CalculationUpdate
                RemoveHandler moStrategyItem.Loaded, AddressOf moStrategyItem_Loaded
                RemoveHandler moStrategyItem.NewMarketDetails, AddressOf moStrategyItem_NewMarketDetails
                RemoveHandler moStrategyItem.StrategyMarketDepthUpdate, AddressOf moStrategyItem_StrategyMarketDepthUpdate
                moStrategyItem.Dispose()
            End If

            moStrategyItem = New StrategyItem()
            AddHandler moStrategyItem.CalculationUpdate, AddressOf moStrategyItem_CalculationUpdate
            AddHandler moStrategyItem.Loaded, AddressOf moStrategyItem_Loaded
            AddHandler moStrategyItem.NewMarketDetails, AddressOf moStrategyItem_NewMarketDetails
            AddHandler moStrategyItem.StrategyMarketDepthUpdate, AddressOf moStrategyItem_StrategyMarketDepthUpdate
            moStrategyItem.AddLegs(GetBuySellLegs(GetEditorLegs()))
            moStrategyItem.Init(moCalculationTimer, False)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the editor's handlers, takes it off the panel and out of the list, then disposes
    ''' it. When removeall is set, the template tabs and the strategy item are not updated here.
    ''' After the form is disposed, the call does nothing.
    ''' </summary>
    Private Sub RemoveLegEditor(ByVal editor As StrategyLegEditor, Optional ByVal removeall As Boolean = False)
        Try
            If Not mbIsDisposed Then

                If editor IsNot Nothing Then

                    RemoveHandler editor.Remove, AddressOf LegEditor_Remove
                    RemoveHandler editor.Changed, AddressOf LegEditor_Changed

                    pnlLegs.Controls.Remove(editor)
                    moLegEditors.Remove(editor)
                    editor.Dispose()
                    If Not removeall Then
                        'After removing a lefEditor,strategy should go back to default state: UIToolquote:6751
                        UpdateApplicableTemplateTabs()
                        UpdateStrategyItem()
                    End If
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Resets each editor and rebuilds the strategy item from the reset legs, then clears the shown
    ''' strategy name. The editors themselves are kept.
    ''' </summary>
    Private Sub ResetStrategy()

        Try
            ClearLHS()

            For Each editor In moLegEditors
                editor.Reset()
            Next

            UpdateStrategyItem()

            lblStrategyName.Text = ""

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a strip: for each requested expiry index in order, each leg of the current strategy
    ''' is copied to the same strike and call or put in that expiry, keeping its side, ratio and
    ''' futures price scope. Legs without a market are skipped. The first leg's contract must have
    ''' all its markets loaded, or nothing happens. For two expiries and a two-leg strategy, the new
    ''' item gets four legs grouped by expiry.
    ''' </summary>
    Private Sub AddStripLegs(ByVal poExpiries As List(Of Integer))

        Try
            Dim loContract = moStrategyItem.Legs(0).Market.Contract
            If loContract IsNot Nothing AndAlso loContract.Markets.Complete Then

                Dim loLegs As New List(Of StrategyLegBase)
                For Each lnExpiry In poExpiries

                    For Each loOrig In moStrategyItem.Legs

                        If loOrig.Market IsNot Nothing Then

                            Dim loMarket As Market = Nothing

                            Dim loExpiry = loContract.Expiries.Item(lnExpiry)
                            If loExpiry IsNot Nothing Then
                                ' Every strike row in the expiry is checked against the original
                                ' leg's strike, and if several match, the last one wins. A leg
                                ' that is neither a call nor a put finds no market, so it leads to
                                ' the missing-strike message.
                                For Each loXML In loExpiry
                                    If loXML.StrikePrice = loOrig.Market.StrikePrice Then
                                        If loOrig.Market.ContractType = ContractType.Call Then
                                            loMarket = loXML.CallMarket
                                        ElseIf loOrig.Market.ContractType = ContractType.Put Then
                                            loMarket = loXML.PutMarket
                                        End If
                                    End If
                                Next
                            End If

                            If loMarket IsNot Nothing Then
                                loLegs.Add(New StrategyOptionLeg(loMarket, loOrig.BuySell, loOrig.Ratio,
                                                                 loOrig.FuturesPriceScope))
                            Else

                                ' The message names the expiry, strike and call or put that is
                                ' missing, and the Exit Sub means no strip is added at all.
                                Dim lsExpiry = GetExpiryDateDisplay(lnExpiry)
                                Dim lsStrike = Price.ToStrikeDisplay(loOrig.Market.GetUnderlyingOrSelf(), loOrig.Market.StrikePrice)
                                Dim lsCallPut = DALLEDEX.OptionsMath.Util.Modeling.GetCallPut(loOrig.Market.ContractType).ToString()

                                Dialogs.Confirm(Me,
                                                ResourceManager.GetResourceString(Me.GetType(),
                                                    String.Format("Strip cannot be created. {0} {1} {2} does not exist.",
                                                                  lsExpiry,
                                                                  lsStrike,
                                                                  lsCallPut)),
                                            ResourceManager.GetResourceString(Me.GetType(), "Strip Creation Error"),
                                            True, True, True, False, -1)
                                Exit Sub
                            End If


                        End If
                    Next

                Next

                ' The new item is built only after every leg has found a market, since the loop
                ' exits on the first gap; it is then passed to AddStrategyItem.
                Dim nStrat As New StrategyItem()
                nStrat.AddLegs(loLegs)
                AddStrategyItem(nStrat)

            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Compares the market's legs with the editors' buy and sell legs position by position. If any
    ''' market differs by reference, the window is rebuilt from the strategy's market through
    ''' AddStrategyItem. Editor legs beyond the market's leg count are not compared.
    ''' </summary>
    Private Sub SyncLegEditorsToStrategyItemMarket()
        Try
            '*** The leg editor needs to stay in sync with strategy item when strategy item is changed due to an underlying price being pulled
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Market IsNot Nothing Then
                ' strategy item does have market
                Dim loMarket = moStrategyItem.Market
                Dim lbleg_equal As Boolean = True
                ' Legs are compared by object identity and by index. The editor legs with a defined
                ' side must number at least as many as the market's legs; otherwise the indexing
                ' throws and is traced.
                Dim loEditorLegs = GetBuySellLegs(GetEditorLegs())
                For i = 0 To moStrategyItem.Market.Legs.Count - 1
                    Dim loMarket2 = loEditorLegs(i).Market
                    If loEditorLegs(i).Market IsNot moStrategyItem.Market.Legs(i).Market Then
                        lbleg_equal = False
                        Exit For
                    End If
                Next
                If Not lbleg_equal Then
                    ' create new strategy item
                    AddStrategyItem(StrategyItem.FromMarket(loMarket))
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the legs in editor order, which is the order the strategy item and the templates
    ''' receive them. If an exception occurs, the list holds the legs collected up to that point.
    ''' </summary>
    Private Function GetEditorLegs() As List(Of StrategyLegBase)
        Dim loLegs As New List(Of StrategyLegBase)
        Try

            For Each editor In moLegEditors
                loLegs.Add(editor.Leg)
            Next
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return loLegs
    End Function

    ''' <summary>
    ''' Drops legs whose side is still Undefined and keeps the rest in order; a Nothing list gives
    ''' an empty one.
    ''' </summary>
    Private Function GetBuySellLegs(ByVal legs As List(Of StrategyLegBase)) As List(Of StrategyLegBase)
        Dim buySellLegs As New List(Of StrategyLegBase)
        Try
            If legs IsNot Nothing Then
                For Each leg In legs
                    If leg.BuySell <> BuySell.Undefined Then
                        buySellLegs.Add(leg)
                    End If
                Next
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return buySellLegs
    End Function

    ''' <summary>
    ''' Returns the widest preferred editor width, or 0 when there are no editors, in which case the
    ''' form size depends on the toolbars alone.
    ''' </summary>
    Private Function GetLegEditorWidth() As Integer
        Dim llWidth As Integer = 0
        Try
            For Each editor In moLegEditors
                Dim lnEditorWidth = editor.GetPreferredWidth()
                If lnEditorWidth > llWidth Then
                    llWidth = lnEditorWidth
                End If
            Next
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return llWidth
    End Function

    ''' <summary>
    ''' Each strip's width is the sum of its visible items' widths plus their left and right
    ''' margins, and the result is the widest strip. Hidden items do not count, so the result
    ''' depends on the visibility set by UpdateStrategyControls. The 200 is returned only if the
    ''' measuring throws.
    ''' </summary>
    Private Function GetToolbarsWidth() As Integer
        Dim lnMinWidth As Integer = 200
        Try
            Dim lnMarket = 0
            For Each item As ToolStripItem In tsMarket.Items
                If item.Visible Then
                    lnMarket = lnMarket + item.Width + item.Margin.Right + item.Margin.Left
                End If
            Next

            Dim lnResults = 0
            For Each item As ToolStripItem In tsResults.Items
                If item.Visible Then
                    lnResults = lnResults + item.Width + item.Margin.Right + item.Margin.Left
                End If
            Next

            Dim lnSolvedName = 0
            For Each item As ToolStripItem In tsSolvedName.Items
                If item.Visible Then
                    lnSolvedName = lnSolvedName + item.Width + item.Margin.Right + item.Margin.Left
                End If
            Next

            Dim lnTools = 0
            For Each item As ToolStripItem In tsTools.Items
                If item.Visible Then
                    lnTools = lnTools + item.Width + item.Margin.Right + item.Margin.Left
                End If
            Next

            lnMinWidth = Math.Max(lnMarket, Math.Max(lnResults, Math.Max(lnSolvedName, lnTools)))

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return lnMinWidth
    End Function

    ''' <summary>
    ''' This is the height of all four strips stacked. The 50 is only the fallback for when reading
    ''' the heights throws.
    ''' </summary>
    Private Function GetToolbarsHeight() As Integer
        Dim lnHeight As Integer = 50
        Try
            lnHeight = tsTools.Height + tsSolvedName.Height + tsResults.Height + tsMarket.Height
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return lnHeight
    End Function

    ''' <summary>
    ''' After the base class saves, the current visibility, size, splitter distance and panel
    ''' minimum are copied into the config and written to the node; OnLoad later restores them. A
    ''' minimum save writes only the base settings.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        Try

            MyBase.SaveSettings(poNode, pblnMinimum)

            If poNode IsNot Nothing Then
                If Not pblnMinimum Then
                    moConfig.StartVisible = Me.Visible
                    moConfig.OrginalHeight = Me.Height
                    moConfig.OrginalWidth = Me.Width
                    moConfig.OrginalSplitterDistance = scSplitter.SplitterDistance
                    moConfig.OrginalPanel1MinSize = scSplitter.Panel1MinSize
                    ConfigUtil.SaveConfigSettings(moConfig, poNode, False, False, ConfigContext.Default, True)
                End If
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region " Overrides "

    ''' <summary>
    ''' The order matters. Settings load first because SetPanelOneMinSize and the restore lines read
    ''' moConfig. The panel minimum is set before the saved splitter distance is applied, so the
    ''' restore happens with the current minimum already in place.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        Try

            LoadSettings(StartupParams.Settings)

            UpdateStrategyControls()
            UpdateLayout()
            UpdateGlobalFonts()

            ClearAll()

            SetControlsMinWidth()
            SetPanelOneMinSize()
            ' These values come from the config last written by SaveSettings or SetFormSize.
            Me.Visible = moConfig.StartVisible
            Me.Height = moConfig.OrginalHeight
            Me.Width = moConfig.OrginalWidth
            scSplitter.SplitterDistance = moConfig.OrginalSplitterDistance
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' The config is taken from the shared settings host, not parsed from poNode; the node goes
    ''' only to the base class. A full settings-changed notification then follows.
    ''' </summary>
    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
        Try

            MyBase.LoadSettings(poNode)

            moConfig = Settings.SharedSettingsHost.Instance.OptionStrategySolverConfig

            OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Opens the properties grid with every group expanded, as a popup placed from the screen
    ''' bounds of the properties button.
    ''' </summary>
    Private Sub btnProperities_Click(sender As Object, e As EventArgs) Handles btnProperties.Click
        Try
            Dim loConfig = New Properties.frmGeneralProperties(Me)
            loConfig.grdConfigEditor.GridControl.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.ExpandAll
            Dim loScreen = New Rectangle(tsTools.PointToScreen(btnProperties.Bounds.Location), btnProperties.Size)

            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(Me, loConfig, APIPlus.Util.GetPopupDesktopLocation(loScreen, loConfig))
        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionStrategySolver.btnProperities_Click(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ClearAll()
    End Sub

    ''' <summary>
    ''' On mouse up, shows the strategy confirm dialog for the current strategy at the window's
    ''' location.
    ''' </summary>
    Private Sub btnPitTrade_MouseUp(sender As Object, e As EventArgs) Handles btnPitTrade.MouseUp
        Try
            If moStrategyItem IsNot Nothing Then
                Dialogs.StrategyConfirm(moStrategyItem, False, Me.Location)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#End Region

End Class
End Namespace
