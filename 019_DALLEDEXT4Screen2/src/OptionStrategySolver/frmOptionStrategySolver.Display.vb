' Refreshes the solver window's controls from the current strategy item in moStrategyItem and the
' options in moConfig. UpdateLHS writes the theoretical greeks, theo price and strategy name, then
' decides which of them are visible and which action buttons are enabled.
' UpdateStrategyMarketDepthDisplay fills best bid and offer, their sizes and their edge against
' the theo, and colours prices that cross the theo. The template routines load up to two template
' buttons from the legs in the editors and then check the one that matches the item's template.
' UpdateLayout and UpdateControlFutures each map a single config value onto a control. Every
' routine catches and traces its own exceptions, so a failure can leave controls partly updated
' but never reaches the caller.
Imports T4.Settings
Imports DALLEDEX.APIPlus
Imports T4.Options
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports T4.SharedSettings
Imports DALLEDEX.T4Screen2.OptionStrategies


Namespace OptionStrategySolver
Partial Public Class frmOptionStrategySolver
    Inherits frmCore
    Implements IConfigHost

#Region "Strategy"

#End Region

#Region "Display"

    ''' <summary>
    ''' Values are written only when an item exists and qualifies. Visibility is set afterwards from
    ''' the same test, so an unqualified or missing item hides every greek control. Those controls
    ''' are hidden, not cleared, and keep their old text.
    ''' </summary>
    Private Sub UpdateLHS()
        Try
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.DisqualifyingReason = DisqualifyingReason.None Then

                ' With ApplyABS set, magnitudes are shown. Theta and vega are first rounded to
                ' their display precision. CInt then turns that text into a whole number, rounding
                ' ties to even, before Abs is applied. For example, a rounded theta of "-12.5"
                ' becomes -12 and is shown as 12.
                If moConfig.ApplyABS Then
                    Dim iTheta As Integer = CInt(Price.ToDisplayRounded(moStrategyItem.IMarketConversion, moStrategyItem.Theta, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheta))
                    Dim iVega As Integer = CInt(Price.ToDisplayRounded(moStrategyItem.IMarketConversion, moStrategyItem.Vega, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega))
                    iTheta = Math.Abs(iTheta)
                    iVega = Math.Abs(iVega)

                    lblTheoTheta.Text = iTheta.ToString
                    ' The format "###,###,###" has no decimals and groups by thousands, so a cash
                    ' value of 1234.6 shows as "$1,235". Because # placeholders drop insignificant
                    ' zeros, a zero value shows as just "$". GetValueOrDefault makes a missing
                    ' cash value count as zero.
                    lblTheoThetaDollars.Text = String.Format("${0:###,###,###}", Math.Abs(Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Theta).GetValueOrDefault()))
                    lblTheoVega.Text = iVega.ToString
                    lblTheoVegaDollars.Text = String.Format("${0:###,###,###}", Math.Abs(Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Vega).GetValueOrDefault()))

                    ' The format strings come from the shared option settings, so precision is
                    ' controlled there. A missing greek is treated as 0 before Abs in this branch.
                    btnTheoDelta.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, Math.Abs(moStrategyItem.Delta.GetValueOrDefault()))
                    btnTheoWeightedDelta.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, Math.Abs(moStrategyItem.WeightedDelta.GetValueOrDefault()))
                    lblTheoGamma.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat, Math.Abs(moStrategyItem.Gamma.GetValueOrDefault()))
                    lblTheoOEV.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, Math.Abs(moStrategyItem.OEV.GetValueOrDefault()))
                    lblTheoOEG.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, Math.Abs(moStrategyItem.OEG.GetValueOrDefault()))
                    lblTheoOET.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, Math.Abs(moStrategyItem.OET.GetValueOrDefault()))

                Else
                    ' Signed values are shown here. Nullable values go straight to String.Format,
                    ' where a value that has no content formats as an empty string. A missing
                    ' greek therefore shows only the literal text of its format.
                    lblTheoTheta.Text = Price.ToDisplayRounded(moStrategyItem.IMarketConversion, moStrategyItem.Theta, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheta)
                    lblTheoThetaDollars.Text = String.Format("${0:###,###,###}", Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Theta))
                    lblTheoVega.Text = Price.ToDisplayRounded(moStrategyItem.IMarketConversion, moStrategyItem.Vega, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega)
                    lblTheoVegaDollars.Text = String.Format("${0:###,###,###}", Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Vega))

                    btnTheoDelta.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, moStrategyItem.Delta)
                    btnTheoWeightedDelta.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, moStrategyItem.WeightedDelta)
                    lblTheoGamma.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat, moStrategyItem.Gamma)
                    lblTheoOEV.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, moStrategyItem.OEV)
                    lblTheoOEG.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, moStrategyItem.OEG)
                    lblTheoOET.Text = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, moStrategyItem.OET)
                End If

                ' Theo uses its own precision setting, separate from the greeks.
                Dim sTheoColumnPrice As String = Price.ToDisplayRounded(moStrategyItem.IMarketConversion, moStrategyItem.Theo, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                Dim sTheoColumnDrCr As String = Nothing

                ' When ShowDrCR is off, the debit/credit text stays Nothing. The price is then
                ' followed by a single trailing space.
                If moStrategyItem.DisqualifyingReason = DisqualifyingReason.None AndAlso moConfig.ShowDrCR Then
                    sTheoColumnDrCr = moStrategyItem.DebitCredit
                End If

                ' Joins the rounded theo price and the debit/credit text with one space.
                btnTheoPrice.Text = String.Format("{0} {1}", sTheoColumnPrice, sTheoColumnDrCr)
                lblStrategyName.Text = moStrategyItem.FullName
            End If

            ' bQualifying drives every enable and visibility decision below. A missing item counts
            ' as not qualifying.
            Dim bQualifying As Boolean = moStrategyItem IsNot Nothing AndAlso moStrategyItem.DisqualifyingReason = DisqualifyingReason.None
            ' A disqualified item gets a highlighted message and a blank theo price. A missing
            ' item takes the Else path, so the message is hidden.
            If moStrategyItem IsNot Nothing AndAlso moStrategyItem.DisqualifyingReason <> DisqualifyingReason.None Then
                lblMessages.Visible = True
                btnTheoPrice.Text = ""

                lblMessages.BackColor = Theme.Instance.Styles.ImportantDisplay.BackColor
                lblMessages.ForeColor = Theme.Instance.Styles.ImportantDisplay.FontColor

                ' Only three reasons have a message. Any other non-None reason shows the label
                ' with whatever text it last held. The English text is also the lookup key passed
                ' to the resource manager along with the form's type.
                If moStrategyItem.DisqualifyingReason = DisqualifyingReason.ConfigureMonth Then
                    lblMessages.Text = ResourceManager.GetResourceString(Me.GetType, " Configure Month(s). ")
                ElseIf moStrategyItem.DisqualifyingReason = DisqualifyingReason.NoTradeSeries Then
                    lblMessages.Text = ResourceManager.GetResourceString(Me.GetType, " Select or create a trade series. ")
                ElseIf moStrategyItem.DisqualifyingReason = DisqualifyingReason.NoFutures Then
                    lblMessages.Text = ResourceManager.GetResourceString(Me.GetType, " Manually set the price of the underlying future(s) ")
                End If
            Else
                lblMessages.Visible = False
            End If

            ' Saving, naming, buy/sell and template selection stay enabled even for a disqualified
            ' strategy. Futures control and pit trade require a qualifying one.
            btnSave.Enabled = True
            lblStrategyName.Enabled = True
            btnBuySell.Enabled = True
            btnStrategyTemplate1.Enabled = True
            btnStrategyTemplate2.Enabled = True
            btnControlFutures.Enabled = bQualifying
            btnPitTrade.Enabled = bQualifying

            ' Each value control needs a qualifying item and its own Show flag. Its caption label
            ' also needs ShowLabels, so labels never appear without their values.
            btnTheoDelta.Visible = bQualifying AndAlso moConfig.ShowStrategyDelta
            lblTheoDeltaLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyDelta
            btnTheoWeightedDelta.Visible = bQualifying AndAlso moConfig.ShowStrategyWeightedDelta
            lblTheoWeightedDeltaLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyWeightedDelta
            lblTheoVega.Visible = bQualifying AndAlso moConfig.ShowStrategyVega
            lblTheoVegaLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyVega
            lblTheoVegaDollars.Visible = bQualifying AndAlso moConfig.ShowStrategyVegaDollars
            lblTheoVegaDollarsLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyVegaDollars

            lblTheoOEV.Visible = bQualifying AndAlso moConfig.ShowStrategyOEV
            lblTheoOEVLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyOEV
            lblTheoGamma.Visible = bQualifying AndAlso moConfig.ShowStrategyGamma
            lblTheoGammaLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyGamma
            lblTheoOEG.Visible = bQualifying AndAlso moConfig.ShowStrategyOEG
            lblTheoOEGLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyOEG
            lblTheoTheta.Visible = bQualifying AndAlso moConfig.ShowStrategyTheta
            lblTheoThetaLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyTheta
            lblTheoThetaDollars.Visible = bQualifying AndAlso moConfig.ShowStrategyThetaDollars
            lblTheoThetaDollarsLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyThetaDollars
            lblTheoOET.Visible = bQualifying AndAlso moConfig.ShowStrategyOET
            lblTheoOETLabel.Visible = bQualifying AndAlso moConfig.ShowLabels AndAlso moConfig.ShowStrategyOET

        Catch oEx As Exception
            ' Errors are traced and swallowed, so a display refresh never interrupts the caller.
            TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' The optional depth lets a caller pass a fresh snapshot. Without one, the depth is read from
    ''' the item's market. Nothing happens at all once the form's disposed flag is set.
    ''' </summary>
    Private Sub UpdateStrategyMarketDepthDisplay(Optional depth As MarketDepth = Nothing)
        If Not mbIsDisposed Then
            Try
                ' All six cells are reset to a placeholder and their dynamic back colours cleared
                ' before any data is applied. An empty side or missing depth therefore shows "- -"
                ' with no leftover heat colouring. Fore colours are not reset here.
                Dim sNullDisplay As String = "- -"
                btnBidSize.Text = sNullDisplay
                btnBidPrice.Text = sNullDisplay
                btnOfferPrice.Text = sNullDisplay
                btnOfferSize.Text = sNullDisplay
                btnOfferEdge.Text = sNullDisplay
                btnBidEdge.Text = sNullDisplay
                btnOfferPrice.BackColorDynamic = Color.Empty
                btnOfferSize.BackColorDynamic = Color.Empty
                btnBidPrice.BackColorDynamic = Color.Empty
                btnBidSize.BackColorDynamic = Color.Empty
                btnBidEdge.BackColorDynamic = Color.Empty
                btnOfferEdge.BackColorDynamic = Color.Empty

                If moStrategyItem IsNot Nothing Then
                    ' A tradeable item highlights the theo price button with the trade style. A
                    ' non-tradeable one only has its dynamic back colour cleared.
                    If moStrategyItem.IsTradeable Then
                        btnTheoPrice.BackColorDynamic = Theme.Instance.Styles.TradeDisplay.BackColor
                        btnTheoPrice.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
                        btnTheoPrice.Invalidate()
                    Else
                        btnTheoPrice.BackColorDynamic = Color.Empty
                    End If
                End If

                ' A supplied depth takes priority. Otherwise the item's market is asked, and if
                ' there is neither, only the placeholders remain.
                Dim oDepth As MarketDepth = depth
                If oDepth Is Nothing Then
                    If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Market IsNot Nothing Then
                        oDepth = moStrategyItem.Market.GetDepth()
                    End If
                End If

                If oDepth IsNot Nothing Then


                    If Not oDepth.DisplayBestBid.IsEmpty Then
                        btnBidSize.Text = GetDisplayVolume(oDepth.DisplayBestBid)
                        btnBidPrice.Text = oDepth.DisplayBestBidString
                        If moStrategyItem.Theo.HasValue Then
                            Dim dEdge As Double? = Nothing
                            ' Bid edge is bid cash minus theo cash, converted back to a price in
                            ' the depth's market for display. For example, a bid worth 510 against
                            ' a theo worth 500 gives an edge of 10 in cash terms. A positive value
                            ' means the bid is above the theo.
                            dEdge = CDbl(Price.ToCash(oDepth.Market, oDepth.DisplayBestBid.Price) - Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Theo))
                            Dim oEdge As Price = Price.FromCash(oDepth.Market, dEdge.GetValueOrDefault())
                            If dEdge.HasValue Then
                                btnBidEdge.Text = Price.ToDisplayRounded(oDepth.Market, oEdge, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                            End If
                        End If
                    End If

                    If Not oDepth.DisplayBestOffer.IsEmpty Then
                        btnOfferSize.Text = GetDisplayVolume(oDepth.DisplayBestOffer)
                        btnOfferPrice.Text = oDepth.DisplayBestOfferString
                        If moStrategyItem.Theo.HasValue Then
                            Dim dEdge As Double? = Nothing
                            ' Offer edge is measured the other way round, theo minus offer. With a
                            ' theo worth 500 and an offer worth 490, the edge is +10. In both
                            ' cases a positive edge favours trading against that side.
                            dEdge = CDbl(Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Theo) - Price.ToCash(oDepth.Market, oDepth.DisplayBestOffer.Price))
                            Dim oEdge As Price = Price.FromCash(oDepth.Market, dEdge.GetValueOrDefault())
                            If dEdge.HasValue Then
                                btnOfferEdge.Text = Price.ToDisplayRounded(oDepth.Market, oEdge, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                            End If
                        End If
                    End If

                    ' Heat colouring uses strict comparisons of cash values, so a price equal to
                    ' the theo is left uncoloured. Price, size and edge cells on a side are
                    ' coloured together.
                    If moStrategyItem IsNot Nothing AndAlso moStrategyItem.Theo.HasValue Then
                        ' An offer below the theo takes the offer-under heat-map style.
                        If Not oDepth.DisplayBestOffer.IsEmpty AndAlso Price.ToCash(oDepth.Market, oDepth.DisplayBestOffer.Price) < Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Theo) Then
                            btnOfferPrice.BackColorDynamic = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                            btnOfferPrice.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor
                            btnOfferSize.BackColorDynamic = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                            btnOfferSize.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor
                            btnOfferEdge.BackColorDynamic = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                            btnOfferEdge.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor
                        End If
                        ' A bid above the theo takes the bid-over heat-map style.
                        If Not oDepth.DisplayBestBid.IsEmpty AndAlso Price.ToCash(oDepth.Market, oDepth.DisplayBestBid.Price) > Price.ToCash(moStrategyItem.IMarketConversion, moStrategyItem.Theo) Then
                            btnBidPrice.BackColorDynamic = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                            btnBidPrice.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor
                            btnBidSize.BackColorDynamic = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                            btnBidSize.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor
                            btnBidEdge.BackColorDynamic = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                            btnBidEdge.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor
                        End If
                    End If

                End If
            Catch oEx As Exception
                TraceException(TraceLevel.Error, oEx, "", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A SplitContainer's Orientation names the direction of the splitter bar. A Vertical layout
    ''' (panels stacked top to bottom) therefore needs Orientation.Horizontal. Every other layout
    ''' value gives side-by-side panels.
    ''' </summary>
    Private Sub UpdateLayout()
        Try
            Select Case moConfig.Layout
                Case Config.OptionStrategySolverConfig.SolverLayout.Vertical
                    scSplitter.Orientation = Orientation.Horizontal
                Case Else
                    scSplitter.Orientation = Orientation.Vertical
            End Select
        Catch oEx As Exception
            TraceException(TraceLevel.Error, oEx, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Matches the item's template by reference against the objects stored in the button Tags by
    ''' UpdateApplicableTemplateTabs. That routine must run first. A template held by neither button
    ''' leaves both Checked states as they were.
    ''' </summary>
    Private Sub UpdateApplicableTemplateTabColors()
        Try
            If moStrategyItem.Template IsNot Nothing Then
                If moStrategyItem.Template Is btnStrategyTemplate1.Tag Then
                    btnStrategyTemplate1.Checked = True
                    btnStrategyTemplate2.Checked = False
                ElseIf moStrategyItem.Template Is btnStrategyTemplate2.Tag Then
                    btnStrategyTemplate1.Checked = False
                    btnStrategyTemplate2.Checked = True
                End If
            End If
        Catch oEx As Exception
            TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Both template buttons are hidden and their text and Tags cleared before reloading. A leg set
    ''' with no applicable template therefore shows no buttons.
    ''' </summary>
    Private Sub UpdateApplicableTemplateTabs()
        Try
            btnStrategyTemplate1.Visible = False
            btnStrategyTemplate2.Visible = False
            btnStrategyTemplate1.Text = ""
            btnStrategyTemplate2.Text = ""
            btnStrategyTemplate1.Tag = Nothing
            btnStrategyTemplate2.Tag = Nothing

            ' The editors' legs are upcast to IStrategyLeg because the template lookup takes that
            ' element type.
            Dim oSelectedLegs As List(Of IStrategyLeg) = GetEditorLegs().ConvertAll(Of IStrategyLeg)(Function(leg) leg)
            Dim oApplicableTemplates As List(Of Templates.StrategyTemplateBase) = StrategyTemplates.Instance.GetApplicableTemplates(oSelectedLegs, StrategyTemplates.TemplateType.T4)
            Dim oNextButton As ToolStripButton = Nothing
            ' Only indices 0 and 1 pick a button. From the third template on, oNextButton is still
            ' the second button, so each later template overwrites its Tag and text. With three
            ' templates, button 2 ends up showing the third.
            For i As Integer = 0 To oApplicableTemplates.Count - 1
                Dim oTemplate As Templates.StrategyTemplateBase = oApplicableTemplates(i)
                If i = 0 Then oNextButton = btnStrategyTemplate1
                If i = 1 Then oNextButton = btnStrategyTemplate2
                oNextButton.Visible = True
                oNextButton.Tag = oTemplate
                oNextButton.Text = oTemplate.GetDisplayName(oSelectedLegs)
            Next

            ' With no leg editors, the lower splitter panel is collapsed and the note is shown in
            ' place of the Clear button.
            If moLegEditors.Count > 0 Then
                btnClear.Visible = True
                lblNote.Visible = False
                scSplitter.Panel2Collapsed = False
            Else
                btnClear.Visible = False
                lblNote.Visible = True
                scSplitter.Panel2Collapsed = True
            End If
        Catch oEx As Exception
            TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The caption is "L" for a linked-month futures price scope and "G" for any other scope. Both
    ''' go through the resource manager, so they can be localised.
    ''' </summary>
    Private Sub UpdateControlFutures()
        Try
            If moConfig.FuturesPriceCalculationScope = FuturesPriceCalculationScopeType.LinkedMonth Then
                btnControlFutures.Text = ResourceManager.GetResourceString(Me.GetType, "L")
            Else
                btnControlFutures.Text = ResourceManager.GetResourceString(Me.GetType, "G")
            End If
        Catch oEx As Exception
            TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub
#End Region

End Class
End Namespace
