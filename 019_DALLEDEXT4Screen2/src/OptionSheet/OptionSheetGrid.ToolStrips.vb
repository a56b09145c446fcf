' Keeps the option sheet's tool strips in step with the grid controller: it refreshes labels,
' buttons, colours and visibility from the volatility profile, the underlying market and the
' shared display settings. It also handles tool strip clicks that move the static futures price or
' the knot volatility, open popup editors, or open a contract window. State is shared through
' moGridController, moContractExpiry, SheetConfig.ExpandAllToolStrips and SharedSettingsHost.
' UpdateExpandToolbar fixes the refresh order: visibility is set first, and widths and panel size
' are computed after it. Many routines compare text before assigning it, and exceptions are traced
' and swallowed rather than rethrown.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.ModelManagement.GridEditors
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet
Partial Friend Class OptionSheetGrid
    Inherits ctlCoreBase

    Implements APIPlus.ISettings

#Region "Properites"

#End Region

    ''' <summary>
    ''' Has two branches. A configured profile fills in the price, crux volatility, straddle and
    ''' DTE, sets each optional control's visibility, and sets the futures source icon and colour. A
    ''' missing or unconfigured profile gives the model management button its default lime text and
    ''' hides or clears the pricing controls.
    ''' </summary>
    Private Sub UpdateSheetToolStripOptionControllsDisplay()
        Try
            ' Holds the value from GetCruxVolatility that is formatted into the crux volatility
            ' button text; it stays Nothing outside the configured branch.
            Dim toolstrip_dTE As Double?

            toolstrip_dTE = Nothing

            ' The real expiry date is shown only when the controller, its dynamic data handler,
            ' the expiry group and the call-or-put market all exist; otherwise the label is
            ' blanked.
            If (moGridController IsNot Nothing AndAlso moGridController.DynamicDataHandler IsNot Nothing AndAlso moGridController.ExpiryGroup IsNot Nothing) AndAlso moGridController.ExpiryGroup.CallOrPutMarket IsNot Nothing Then

                ' Assigning only on a change avoids resetting identical text on every refresh.
                If lblRealExpiryDate.Text <> moGridController.ExpiryGroup.CallOrPutMarket.LastTradingDate.ToString Then
                    lblRealExpiryDate.Text = moGridController.ExpiryGroup.CallOrPutMarket.LastTradingDate.ToString
                End If

            Else
                'Adding blank text is not very important to do every time, this statement really has the runner try to do loads of calcs
                If lblRealExpiryDate.Text <> "" Then lblRealExpiryDate.Text = ""
            End If


            ' With no controller the profile is Nothing, which sends control to the unconfigured
            ' branch below.
            Dim objProfile As APIPlus.VolatilityProfileBase = If(moGridController IsNot Nothing, moGridController.Profile, Nothing)


            ' The model management button is reduced to its image and its theme colours are
            ' cleared, undoing the lime highlight set by the other branch.
            If objProfile IsNot Nothing AndAlso objProfile.IsConfigured Then
                With btnModelManagement
                    .DisplayStyle = ToolStripItemDisplayStyle.Image

                    If .Text <> "" Then .Text = ""
                    .BackColorThemeOverride = Color.Empty
                    .ForeColorThemeOverride = Color.Empty
                End With

                ' The "No Futures" resource text stays when there is no data handler or
                ' TryGetATMPrice fails; otherwise the ATM price is formatted for the underlying
                ' market.
                Dim sheetPriceStr = ResourceManager.GetResourceString(Me.GetType(), "No Futures")
                If moGridController IsNot Nothing AndAlso moGridController.DynamicDataHandler IsNot Nothing Then
                    Dim lnPrice As Price? = Nothing
                    If moGridController.DynamicDataHandler.TryGetATMPrice(lnPrice) Then
                        sheetPriceStr = Price.ToDisplay(moGridController.ExpiryGroup.UnderlyingMarket, lnPrice)
                    End If
                End If

                If btnSheetPrice.Text <> sheetPriceStr Then btnSheetPrice.Text = sheetPriceStr

                ' The crux volatility of the profile's volatility calculator is formatted through
                ' strCruxVolatilityFormat below.
                toolstrip_dTE = objProfile.VolCalc.GetCruxVolatility


                With btnCruxVolatility
                    If .Text <> String.Format(strCruxVolatilityFormat, toolstrip_dTE) Then
                        .Text = String.Format(strCruxVolatilityFormat, toolstrip_dTE)
                    End If
                    .BackColorThemeOverride = Color.Empty
                    .ForeColorThemeOverride = Color.Empty

                    ' Visibility is restored here because the unconfigured branch hides this
                    ' button.
                    .Visible = True
                End With


                ' The straddle text is refreshed here only when the straddle button setting is on;
                ' if TryGetATMStraddleDisplay fails, the button keeps its old text.
                If SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetControlsToolStrip.ShowStraddleButton Then
                    Dim lcurrentStraddlePrice = ""
                    If TryGetATMStraddleDisplay(lcurrentStraddlePrice) Then
                        If btnATMStraddlePrice.Text <> lcurrentStraddlePrice Then btnATMStraddlePrice.Text = lcurrentStraddlePrice
                    End If
                End If


                ' Reads the manual DTE flag from the advanced section of the extended profile
                ' config; it stays False when TryGetConfigEx cannot supply that config.
                Dim lbolAllowManualDTE As Boolean = False
                Dim loProfileConfig As Config.ProfileConfig = Nothing
                If moGridController.Profile.Config.TryGetConfigEx(loProfileConfig) Then
                    lbolAllowManualDTE = loProfileConfig.AdvConfig.AllowManualDTE
                End If

                ' The label text is built from the profile's own Config.AllowManualDTE and
                ' ManualDTE and the series AdjustDTE, while the highlight below uses the
                ' advanced-config flag read above.
                Dim DTEText = GetDTEDisplayString(Me.DTE, objProfile.Config.AllowManualDTE, objProfile.Config.ManualDTE, objProfile.Series.Config.AdjustDTE)
                If lblDTE.Text <> DTEText Then lblDTE.Text = DTEText

                ' Highlights the DTE label green-yellow on black when it has text and the series
                ' adjusts DTE, or when manual DTE is allowed. For example, AdjustDTE = 2 with text
                ' "30" is highlighted; AdjustDTE = 0 with manual DTE off clears the overrides back
                ' to the theme.
                If (Not String.IsNullOrWhiteSpace(lblDTE.Text) AndAlso objProfile.Series.Config.AdjustDTE <> 0) Or lbolAllowManualDTE Then
                    If lblDTE.BackColorThemeOverride <> Color.GreenYellow Then lblDTE.BackColorThemeOverride = Color.GreenYellow
                    If lblDTE.ForeColorThemeOverride <> Color.Black Then lblDTE.ForeColorThemeOverride = Color.Black
                Else
                    If Not lblDTE.BackColorThemeOverride.IsEmpty Then
                        lblDTE.BackColorThemeOverride = Color.Empty
                    End If
                    If Not lblDTE.ForeColorThemeOverride.IsEmpty Then
                        lblDTE.ForeColorThemeOverride = Color.Empty
                    End If
                End If


                ' Seeded with the current text so the button keeps it when no new straddle value
                ' is supplied; unlike the earlier block, this runs whatever the straddle setting
                ' is.
                With btnATMStraddlePrice
                    Dim ltxt = .Text
                    TryGetATMStraddleDisplay(ltxt)
                    .Text = ltxt
                End With

                ' Each optional control is shown when all tool strips are expanded or when its own
                ' display setting is on.
                Dim loConfig = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetControlsToolStrip
                Me.btnSheetFuturesDataType.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowFuturesFeedButton
                Me.btnIncreaseSheetFutures.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowStaticFuturesUpDownButtons
                Me.btnDecreaseSheetFutures.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowStaticFuturesUpDownButtons
                Me.btnVolByIncrTickUp.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowVolUpDownButtons
                Me.btnVolByIncrTickDown.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowVolUpDownButtons
                Me.btnATMStraddlePrice.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowStraddleButton
                Me.lblDTE.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowDTELabel
                Me.lblRealExpiryDate.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowRealExpiryDateLabel
                loConfig = Nothing

                ' The sheet price and crux volatility are always shown in the configured branch,
                ' because the other branch hides them.
                Me.btnSheetPrice.Visible = True
                Me.btnCruxVolatility.Visible = True

                ' Chooses the futures source icon and colour. A user static price gives the globe
                ' on orange; otherwise the icon follows the contract's ATM price method, with
                ' PrivateValuation for any other method. With no underlying market the icon keeps
                ' its default value and the background keeps the flat-style theme colour.
                Dim lcolBackgroundColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BackColor
                Dim lePngHere As PngResource
                If moContractExpiry.UnderlyingMarket IsNot Nothing Then
                    If moContractExpiry.UnderlyingMarket.UserStaticPrice.HasValue Then
                        lePngHere = PngResource.GlobeImage
                        lcolBackgroundColor = Color.Orange
                    Else
                        Select Case moContractExpiry.UnderlyingMarket.Contract.UserData.ATMPriceMethod
                            Case APIPlus.FuturesPriceCalculationType.AutomaticStraddle
                                lePngHere = PngResource.AutomaticStraddle
                            Case APIPlus.FuturesPriceCalculationType.LastTradevsBestOffer
                                lePngHere = PngResource.LastTradeVsBestOffer
                            Case APIPlus.FuturesPriceCalculationType.LastTrade
                                lePngHere = PngResource.LastTrade
                            Case Else
                                lePngHere = PngResource.PrivateValuation
                        End Select
                    End If
                End If

                ' The same background is applied to the data type, price and up/down buttons, so
                ' an orange static price marks the whole futures group.
                btnSheetFuturesDataType.ImageResource = lePngHere
                btnSheetFuturesDataType.BackColorThemeOverride = lcolBackgroundColor

                btnSheetPrice.BackColorThemeOverride = lcolBackgroundColor

                btnIncreaseSheetFutures.BackColorThemeOverride = lcolBackgroundColor
                btnDecreaseSheetFutures.BackColorThemeOverride = lcolBackgroundColor

            Else
                ' The unconfigured case: the model management button shows its default caption in
                ' lime and black.
                With btnModelManagement
                    .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText

                    If .Text <> mstrDefaultModelManagementDisplay Then .Text = mstrDefaultModelManagementDisplay

                    .BackColorThemeOverride = Color.Lime
                    .ForeColorThemeOverride = Color.Black
                End With

                With btnCruxVolatility
                    ' Clicking the crux volatility button does nothing while it shows
                    ' DefaultSeriesDisplay, so this text also blocks the knot editor.
                    If .Text <> DefaultSeriesDisplay Then
                        .Text = DefaultSeriesDisplay
                    End If
                    .Visible = False

                    .BackColorThemeOverride = Color.Lime
                    .ForeColorThemeOverride = Color.Black
                End With

                btnVolByIncrTickDown.Visible = False
                btnVolByIncrTickUp.Visible = False
                btnDecreaseSheetFutures.Visible = False
                btnIncreaseSheetFutures.Visible = False
                btnSheetPrice.Visible = False
                btnSheetFuturesDataType.Visible = False


                ' Texts are cleared as well as hidden so stale prices do not reappear when the
                ' controls are shown again.
                btnATMStraddlePrice.Visible = False
                If btnATMStraddlePrice.Text <> "" Then btnATMStraddlePrice.Text = ""
                If btnSheetPrice.Text <> "" Then btnSheetPrice.Text = ""

                ' Only an existing but unconfigured profile shows the model's time in days; with
                ' no profile at all the DTE label keeps its previous text.
                If objProfile IsNot Nothing AndAlso Not objProfile.IsConfigured Then
                    Dim strNewValue = String.Format("{0}", objProfile.Model.GetTimeInDays(False))
                    If lblDTE.Text <> strNewValue Then lblDTE.Text = strNewValue
                End If

                'Background to normal
                btnSheetFuturesDataType.BackColorThemeOverride = Nothing
                ' Nothing for a Color structure is its default, which is the same as the
                ' Color.Empty used elsewhere for theme colours.
                btnSheetPrice.BackColorThemeOverride = Nothing
                btnIncreaseSheetFutures.BackColorThemeOverride = Nothing
                btnDecreaseSheetFutures.BackColorThemeOverride = Nothing
            End If
        Catch ex As Exception
            ' Any failure is traced and the remaining controls keep whatever state they had
            ' reached.
            TraceException(TraceLevel.Error, ex, "", "")
            'Unable to update fields
        End Try
    End Sub

    ''' <summary>
    ''' Runs the refresh in order. The general display sets visibility and strip order, then the
    ''' navigation and futures strips are updated. Minimum widths and the flow panel size are
    ''' computed last, so they reflect the controls that are shown.
    ''' </summary>
    Private Sub UpdateExpandToolbar()
        UpdateSheetToolStripGeneralDisplay()

        DisplayExpiryNavigation()

        DisplayFuturesToolStrip()

        SetToolStripMinimumWidths()
        UpdateFlowPanelSize()
    End Sub

    ''' <summary>
    ''' Builds "&lt;contract&gt; Unavailable" from the contract text and a localised resource; with
    ''' no contract expiry the label keeps its previous text.
    ''' </summary>
    Public Sub SetFailedText()
        Dim strUnavailable = ResourceManager.GetResourceString(Me.GetType(), "Unavailable")

        If moContractExpiry IsNot Nothing Then
            Dim strNewText = String.Format("{0} {1}", moContractExpiry.Contract.ToString, strUnavailable)
            If lblFailed.Text <> strNewText Then lblFailed.Text = strNewText
        End If
    End Sub

    ''' <summary>
    ''' Clearing UserStaticPrice returns the underlying to live pricing, and the display then picks
    ''' its icon from the ATM price method instead of the orange globe.
    ''' </summary>
    Private Sub SetProfileFuturesToLive()
        Try
            If moContractExpiry IsNot Nothing AndAlso moContractExpiry.UnderlyingMarket IsNot Nothing Then
                moContractExpiry.UnderlyingMarket.UserStaticPrice = Nothing
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' A value makes the underlying price static; passing Nothing has the same effect as
    ''' SetProfileFuturesToLive, but without exception tracing.
    ''' </summary>
    Private Sub SetStaticFuturesPrice(ByVal poPrice As Price?)
        If moContractExpiry IsNot Nothing AndAlso moContractExpiry.UnderlyingMarket IsNot Nothing Then
            moContractExpiry.UnderlyingMarket.UserStaticPrice = poPrice
        End If
    End Sub

    ''' <summary>
    ''' Moves the static futures price by the profile's futures increment. It starts from the
    ''' current static price or, failing that, the live ATM price. An increase is rounded down and a
    ''' decrease rounded up, back toward the start, before the result is stored. The first click
    ''' therefore switches the sheet from live to static futures.
    ''' </summary>
    Private Sub IncrementFuturesPrice(ByVal increase As Boolean)
        Try
            Dim loConfig As Config.ProfileConfig = Nothing

            ' Does nothing without an underlying market, with an empty profile, or when the
            ' extended profile config cannot be read.
            If moContractExpiry.UnderlyingMarket IsNot Nothing AndAlso Not moGridController.Profile.IsEmpty AndAlso moGridController.Profile.Config.TryGetConfigEx(loConfig) Then
                Dim lnPrice = moContractExpiry.UnderlyingMarket.UserStaticPrice
                If Not lnPrice.HasValue Then
                    ' A failed ATM lookup leaves lnPrice explicitly empty, so no static price is
                    ' written.
                    If Not moGridController.DynamicDataHandler.TryGetATMPrice(lnPrice) Then
                        lnPrice = Nothing
                    End If
                End If

                If lnPrice.HasValue Then
                    If increase Then
                        lnPrice = lnPrice.Value.AddIncrements(moContractExpiry.UnderlyingMarket, loConfig.FuturesConfig.ProfileFuturesIncrement)
                        lnPrice = lnPrice.Value.RoundDown(moContractExpiry.UnderlyingMarket)
                    Else
                        lnPrice = lnPrice.Value.AddIncrements(moContractExpiry.UnderlyingMarket, -loConfig.FuturesConfig.ProfileFuturesIncrement)
                        lnPrice = lnPrice.Value.RoundUp(moContractExpiry.UnderlyingMarket)
                    End If
                    moContractExpiry.UnderlyingMarket.UserStaticPrice = lnPrice
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Expiry navigation currently consists only of re-applying the fixed tool strip order.
    ''' </summary>
    Public Sub DisplayExpiryNavigation()
        SetToolStripOrder()
    End Sub

    Public Sub CenterSheet()
        ' Centring is delegated to the controller's at-the-money centring.
        moGridController.CenterAtTheMoney()
    End Sub

    ''' <summary>
    ''' Subscribes the controller's market data and refreshes its check time; this does nothing when
    ''' there is no controller or data handler.
    ''' </summary>
    Public Sub Subscribe()
        If moGridController IsNot Nothing AndAlso moGridController.DynamicDataHandler IsNot Nothing Then
            moGridController.DynamicDataHandler.Subscribe()
            moGridController.UpdateCheckTime()
        End If
    End Sub


    ''' <summary>
    ''' Mirrors Subscribe, and also does nothing without a controller or data handler.
    ''' </summary>
    Public Sub Unsubscribe()
        If moGridController IsNot Nothing AndAlso moGridController.DynamicDataHandler IsNot Nothing Then
            moGridController.DynamicDataHandler.Unsubscribe()
            moGridController.UpdateCheckTime()
        End If

    End Sub

    Public Function IsSubscribe() As Boolean
        ' Reports False instead of failing when there is no controller or data handler.
        If moGridController Is Nothing OrElse moGridController.DynamicDataHandler Is Nothing Then Return False
        Return moGridController.DynamicDataHandler.IsSubscribed
    End Function

    ''' <summary>
    ''' When called from a non-UI thread, it marshals itself onto the control's thread through
    ''' GUIInvoke and does no work on the calling thread.
    ''' </summary>
    Public Sub UpdateSheetToolStripGeneralDisplay()
        Try
            If Me.InvokeRequired Then
                GUIInvoke(Me, New MethodInvoker(AddressOf UpdateSheetToolStripGeneralDisplay), Nothing, False)
            Else
                ' In a horizontal layout the up and down buttons show left and right arrows,
                ' because sheets move sideways there.
                If SheetLayout = modOptions.OptionSheetLayoutType.Horizontal Then
                    btnMoveSheetUp.SpecialButtonType = SpecialButtonType.ArrowLeft
                    btnMoveSheetDown.SpecialButtonType = SpecialButtonType.ArrowRight
                Else
                    btnMoveSheetUp.SpecialButtonType = SpecialButtonType.ArrowUp
                    btnMoveSheetDown.SpecialButtonType = SpecialButtonType.ArrowDown
                End If

                ' A live data handler shows the controls; without one the failed label is shown,
                ' and the remove and move buttons are forced visible whatever the expand setting
                ' is.
                If moGridController IsNot Nothing AndAlso moGridController.DynamicDataHandler IsNot Nothing Then
                    lblFailed.Visible = False

                    tsOptionSheetControls.Visible = True

                    Dim loProfile As APIPlus.VolatilityProfileBase = moGridController.Profile


                    ' The series label needs a non-empty series and expanded tool strips. A linked
                    ' series is prefixed with the localised "linked" word between asterisks.
                    If Not loProfile.Series.IsEmpty AndAlso SheetConfig.ExpandAllToolStrips Then
                        If Not lblSeries.Text.Equals(loProfile.Series.Config.Name) Then
                            If loProfile.Series.LinkedParent IsNot Nothing Then
                                If lblSeries.Text <> String.Format("*{0}* {1}", ResourceManager.GetResourceString(Me.GetType(), "linked"), loProfile.Series.ToString) Then
                                    lblSeries.Text = String.Format("*{0}* {1}", ResourceManager.GetResourceString(Me.GetType(), "linked"), loProfile.Series.ToString)
                                End If

                            Else
                                If lblSeries.Text <> String.Format("{0}", loProfile.Series.ToString) Then
                                    lblSeries.Text = String.Format("{0}", loProfile.Series.ToString)
                                End If
                            End If
                        End If
                        lblSeries.Visible = True
                    Else
                        lblSeries.Visible = False
                    End If

                    ' In the working case, remove and move appear only when all tool strips are
                    ' expanded.
                    btnRemoveSheet.Visible = SheetConfig.ExpandAllToolStrips
                    btnMoveSheetDown.Visible = SheetConfig.ExpandAllToolStrips
                    btnMoveSheetUp.Visible = SheetConfig.ExpandAllToolStrips

                    Dim loConfig = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetControlsToolStrip
                    Me.btnCenterSheet.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowCenterButton
                    Me.lblShortDescription.Visible = SheetConfig.ExpandAllToolStrips OrElse loConfig.ShowShortDesription
                    loConfig = Nothing

                    wsbNew.Visible = True
                Else
                    lblFailed.Visible = True

                    btnRemoveSheet.Visible = True
                    btnMoveSheetDown.Visible = True
                    btnMoveSheetUp.Visible = True

                    SetFailedText()
                End If

                ' The fixed strip order is re-applied at the end of both branches.
                SetToolStripOrder()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the flow panel order fixed: failed label, tsControls, tsMonths, tsFutures, then
    ''' tsOptionSheetControls. Indexes are set only when any control is out of place, so the panel
    ''' is not rearranged when it is already in order.
    ''' </summary>
    Private Sub SetToolStripOrder()
        Try
            If flpToolstripPanel.Controls.GetChildIndex(lblFailed) <> 0 OrElse _
                flpToolstripPanel.Controls.GetChildIndex(tsControls) <> 1 OrElse _
                flpToolstripPanel.Controls.GetChildIndex(tsMonths) <> 2 OrElse _
                flpToolstripPanel.Controls.GetChildIndex(tsFutures) <> 3 OrElse _
                flpToolstripPanel.Controls.GetChildIndex(tsOptionSheetControls) <> 4 Then

                flpToolstripPanel.Controls.SetChildIndex(lblFailed, 0)
                flpToolstripPanel.Controls.SetChildIndex(tsControls, 1)
                flpToolstripPanel.Controls.SetChildIndex(tsMonths, 2)
                flpToolstripPanel.Controls.SetChildIndex(tsFutures, 3)
                flpToolstripPanel.Controls.SetChildIndex(tsOptionSheetControls, 4)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only the UseContractWindowEntry and MultiSheetMode parameters trigger a DisplayRefresh; all
    ''' other parameter changes are ignored here.
    ''' </summary>
    Public Sub PostConfig(e As T4Grid.Configuration.PostConfigArgs)
        Try
            If e.Parameter.ParamId = "UseContractWindowEntry" Then
                DisplayRefresh()
            End If

            If e.Parameter.ParamId = "MultiSheetMode" Then
                DisplayRefresh()
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


#Region "Toolstrip Event Handlers"

    ''' <summary>
    ''' Opens a new model builder for the controller's contract and expiry date, with option
    ''' valuation as the profile use.
    ''' </summary>
    Private Sub VolatilityToolstripButton_Click(sender As Object, e As System.EventArgs)
        Try
            GlobalCore.NewModelBuilder(moGridController.Contract, moGridController.ExpiryDate, APIPlus.ProfileUseType.OptionValuation)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Raises every knot's volatility by the configured skew volatility increment, then refreshes
    ''' the general display; nothing happens if the extended config cannot be read.
    ''' </summary>
    Private Sub btnVolByIncrTickUp_Click(sender As Object, e As System.EventArgs) Handles btnVolByIncrTickUp.Click
        Try
            Dim loConfig As Config.ProfileConfig = Nothing

            If moGridController.Profile.Config.TryGetConfigEx(loConfig) Then
                moGridController.Profile.VolCalc.IncrementKnotsVolatility(New Double?(loConfig.SkewConfig.Increments.VolatilityIncrement))
                UpdateSheetToolStripGeneralDisplay()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Private Sub btnCruxVolatility_Click(sender As Object, e As System.EventArgs) Handles btnCruxVolatility.Click
        Try
            If moGridController IsNot Nothing AndAlso btnCruxVolatility.Text <> DefaultSeriesDisplay Then
                ' Bounds.Location is relative to the tool strip, so it is converted to screen
                ' coordinates to anchor the popup under the button.
                Dim pt As Point = btnCruxVolatility.Bounds.Location
                Dim pointTranslate As Point = tsOptionSheetControls.PointToScreen(pt)

                moGridController.EditProfileKnots(Me.ParentForm, pointTranslate, btnCruxVolatility.Size, KnotsEditorPopupForm.KnotEditorMode.Manual)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnVolByIncrTickDown_Click(sender As Object, e As System.EventArgs) Handles btnVolByIncrTickDown.Click
        Try
            Dim loConfig As Config.ProfileConfig = Nothing

            If moGridController.Profile.Config.TryGetConfigEx(loConfig) Then
                Dim lnVolIncrement As Double? = loConfig.SkewConfig.Increments.VolatilityIncrement

                ' Negating the same increment makes this the exact opposite of the tick-up button.
                moGridController.Profile.VolCalc.IncrementKnotsVolatility(-lnVolIncrement)
                UpdateSheetToolStripGeneralDisplay()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Private Sub btnMoveSheetDown_Click(sender As Object, e As System.EventArgs) Handles btnMoveSheetDown.Click
        ' ManualMove carries False for down and True for up, matching the button.
        RaiseEvent ManualMove(Me, False)
    End Sub

    Private Sub btnMoveSheetUp_Click(sender As Object, e As System.EventArgs) Handles btnMoveSheetUp.Click
        RaiseEvent ManualMove(Me, True)
    End Sub

    ''' <summary>
    ''' Opens the same knot editor as the crux volatility button, but in straddle mode.
    ''' </summary>
    Private Sub btnATMStraddlePrice_Click(sender As Object, e As System.EventArgs) Handles btnATMStraddlePrice.Click
        Try
            If moGridController IsNot Nothing Then
                Dim pt As Point = btnATMStraddlePrice.Bounds.Location
                Dim pointTranslate As Point = tsOptionSheetControls.PointToScreen(pt)

                moGridController.EditProfileKnots(Me.ParentForm, pointTranslate, btnATMStraddlePrice.Size, KnotsEditorPopupForm.KnotEditorMode.Straddle)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a contract window for the underlying market unless the global settings or the profile
    ''' make the sheet view-only. A default ProfileConfig is used when the extended config is
    ''' unavailable. A futures quantity is passed only when the profile enables click-trading
    ''' quantities; otherwise Nothing is passed.
    ''' </summary>
    Private Sub btnFutMonth_Click(sender As Object, e As System.EventArgs) Handles btnFutMonth.Click
        Try
            Dim lbolGlobalClickTradingNotAllowed = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlySheet
            Dim lnGlobalClickTradingQuantity As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.FutureQuantity

            Dim loConfig As Config.ProfileConfig = Nothing
            If Not moGridController.Profile.Config.TryGetConfigEx(loConfig) Then
                loConfig = New Config.ProfileConfig(moGridController.Profile)
            End If
            If Not lbolGlobalClickTradingNotAllowed And Not loConfig.ClickTradingConfig.ViewOnly Then
                Dim loMarket As APIPlus.Market = moGridController.ExpiryGroup.UnderlyingMarket

                If loConfig Is Nothing OrElse Not loConfig.ClickTradingConfig.ClickTradingQuantitiesEnabled Then
                    GlobalCore.NewContractWindow(Nothing, loMarket.Contract, loMarket.MarketID, "", Nothing, "")
                Else
                    GlobalCore.NewContractWindow(Nothing, loMarket.Contract, loMarket.MarketID, "", loConfig.ClickTradingConfig.ProfileFutureQuantity, "")
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub
#End Region

End Class
End Namespace
