' Adds futures click trading, localized toolbar tooltips and the state properties to the option
' sheet grid control, most of which read or write through the grid controller held in
' moGridController. A mouse-up on the best bid or best offer buttons of the futures strip reads
' the underlying market's depth. It resolves quantity and price-prompt levels from the global
' click-trading settings, which the profile's config can override. It then either submits a limit
' order through the price confirmation dialog or opens a contract window. The layout and
' toolbar-expansion setters write to the sheet config, rebuild or refresh the display and then
' raise LayoutChangeFinished.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart.Controls
Imports T4.Grid
Imports DALLEDEX.T4Screen2.Settings
Imports T4.Options
Imports T4.Global.Constants
Imports T4.API

Namespace OptionSheet
	Partial Friend Class OptionSheetGrid : Inherits ctlCoreBase : Implements APIPlus.ISettings

		''' <summary>
		''' Handler signatures for the sheet's public events; each passes the sheet itself so a
		''' listener handling several sheets can tell which one raised it.
		''' </summary>
		Public Delegate Sub CaptionChangedEventHandler(ByVal poSheet As OptionSheetGrid, ByVal psDescription As String)
		Public Delegate Sub FitAndCenterCompleteEventHandler(ByVal poSheet As OptionSheetGrid)
		Public Delegate Sub LayoutChangeFinishedEventHandler(ByVal poSheet As OptionSheetGrid)
		Public Delegate Sub ManualMoveEventHandler(ByVal poSheet As OptionSheetGrid, ByVal poMoveUp As Boolean)
		Public Delegate Sub RemoveSheetEventHandler(ByVal poSheet As OptionSheetGrid)
		Private Delegate Sub UnderlyingMarketDepthUpdateDelegate(ByVal poMarket As APIPlus.ReferenceMarket, ByVal poDepth As APIPlus.MarketDepth)
		Private Delegate Sub UnderlyingMarketSettlementDelegate(ByVal poMarket As APIPlus.ReferenceMarket, ByVal poSettlement As APIPlus.MarketSettlement)

		''' <summary>
		''' Handles both the size and the price button of the futures best bid. Nothing happens when
		''' either the global sheet setting or the profile's click-trading config is view-only.
		''' </summary>
		Private Sub BestBid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnFutBestBidSize.MouseUp, btnFutBestBidPrice.MouseUp
			Try
				Dim rectBounds As Rectangle = Rectangle.Empty
				Dim eBuySell As BuySell = BuySell.Undefined
				Dim oPrice As Price? = Nothing
				Dim bViewOnlySheet As Boolean = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlySheet
				Dim oProfile As APIPlus.VolatilityProfileBase = moGridController.Profile
				Dim oProfileConfig As Config.ProfileConfig = Nothing
				' When the profile holds no ProfileConfig, a new one built from the profile
				' supplies the view-only, quantity and prompt-level values read below.
				If Not oProfile.Config.TryGetConfigEx(Of Config.ProfileConfig)(oProfileConfig) Then oProfileConfig = New Config.ProfileConfig(oProfile)
				Dim bViewOnlyProfile As Boolean = oProfileConfig.ClickTradingConfig.ViewOnly

				If Not bViewOnlySheet AndAlso Not bViewOnlyProfile Then
					Dim bOfferSide As Boolean? = Nothing
					Dim bJoin As Boolean? = Nothing
					Dim iQuantity As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.FutureQuantity
					Dim iPricePromptLevels As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.PricePromptLevelsFutures
					' Profile settings replace the global ones only when their switch is on. For
					' example, a global FutureQuantity of 1 with ClickTradingQuantitiesEnabled and
					' a ProfileFutureQuantity of 5 gives 5.
					If oProfileConfig.ClickTradingConfig.ClickTradingQuantitiesEnabled Then iQuantity = oProfileConfig.ClickTradingConfig.ProfileFutureQuantity
					If oProfileConfig.ClickTradingConfig.UseProfilePricePromptLevels Then iPricePromptLevels = oProfileConfig.ClickTradingConfig.ProfileFuturePricePromptLevels

					Dim oDepth As APIPlus.MarketDepth = moGridController.ExpiryGroup.UnderlyingMarket.Reference.GetDepth()
					oPrice = oDepth.DisplayBestBid.Price
					Dim oOfferPrice As Price? = oDepth.DisplayBestOffer.Price

					' Both sides of the displayed book must have a price. If either is empty,
					' bOfferSide and bJoin stay Nothing, eBuySell stays Undefined, and the click
					' falls through to opening a contract window.
					If oOfferPrice.HasValue AndAlso oPrice.HasValue AndAlso (sender Is btnFutBestBidPrice OrElse sender Is btnFutBestBidSize) Then
						bOfferSide = False
						' The size button and the price button use separate join settings, so the
						' same mouse button can join on one and cross on the other.
						If sender Is btnFutBestBidSize Then
							bJoin = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinSize
						ElseIf sender Is btnFutBestBidPrice Then
							bJoin = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinPrice
						End If
					End If

					' The second argument is True for any button other than the left one. Together
					' with the side and the join flag, this lets GetBuySell decide the order side.
					If bOfferSide.HasValue And bJoin.HasValue Then eBuySell = modOptions.GetBuySell(bOfferSide.Value, Not (e.Button = MouseButtons.Left), bJoin.Value)

					' An order is built only for a defined side and a known price; every other
					' case opens a contract window for the underlying market with the resolved
					' quantity.
					If eBuySell <> BuySell.Undefined AndAlso oPrice.HasValue Then
						Dim oSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionSheet, OrderSourceMethod.Unknown)
						' Screen rectangle that starts at the size button's location and spans the
						' combined width of both bid buttons. It is handed to the confirmation
						' dialog together with the price.
						rectBounds = New Rectangle(tsFutures.PointToScreen(btnFutBestBidSize.Bounds.Location), New Size(btnFutBestBidPrice.Bounds.Size.Width + btnFutBestBidSize.Bounds.Size.Width, btnFutBestBidPrice.Bounds.Size.Height))
						' A single limit order with normal time type at the clicked best bid
						' price, for the resolved quantity on the current account.
						oSubmit.Add(GlobalCore.Account, oDepth.Market, eBuySell, PriceType.Limit, TimeType.Normal, iQuantity, oPrice, Nothing, OpenClose.Undefined, "", Nothing, Nothing, GlobalCore.IsPrimaryUser, 0, "", 0)
						Dim bConfirm As Boolean = True
						' Confirmation is switched off only when the order-entry
						' TradeConfirmations setting is None; every other setting keeps it on.
						If GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.None Then bConfirm = False
						' The last-but-one argument tells the dialog whether the resolved side is
						' a sell.
						Dialogs.PriceConfirm(Me.ParentForm, oDepth.Market, oPrice, rectBounds, oSubmit, iPricePromptLevels, tsFutures.Font, eBuySell = BuySell.Sell, bConfirm)
					Else
						GlobalCore.NewContractWindow(Nothing, oDepth.Market.Contract, oDepth.Market.MarketID, "", iQuantity, "")
					End If
				End If
			Catch ex As Exception
				modTrace.TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		''' <summary>
		''' Mirrors BestBid_MouseUp for the offer buttons: the side passed to GetBuySell is the
		''' offer side and the price is the displayed best offer.
		''' </summary>
		Private Sub BestOffer_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnFutBestOfferPrice.MouseUp, btnFutBestOfferSize.MouseUp
			Try
				Dim rectBounds As Rectangle = Rectangle.Empty
				Dim eBuySell As BuySell = BuySell.Undefined
				Dim oPrice As Price? = Nothing
				Dim bViewOnlySheet As Boolean = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlySheet
				Dim oProfile As APIPlus.VolatilityProfileBase = moGridController.Profile
				Dim oProfileConfig As Config.ProfileConfig = Nothing
				If Not oProfile.Config.TryGetConfigEx(Of Config.ProfileConfig)(oProfileConfig) Then oProfileConfig = New Config.ProfileConfig(oProfile)
				Dim bViewOnlyProfile As Boolean = oProfileConfig.ClickTradingConfig.ViewOnly

				If Not bViewOnlySheet AndAlso Not bViewOnlyProfile Then
					Dim bOfferSide As Boolean? = Nothing
					Dim bJoin As Boolean? = Nothing
					Dim iQuantity As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.FutureQuantity
					Dim iPricePromptLevels As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.PricePromptLevelsFutures
					If oProfileConfig.ClickTradingConfig.ClickTradingQuantitiesEnabled Then iQuantity = oProfileConfig.ClickTradingConfig.ProfileFutureQuantity
					If oProfileConfig.ClickTradingConfig.UseProfilePricePromptLevels Then iPricePromptLevels = oProfileConfig.ClickTradingConfig.ProfileFuturePricePromptLevels

					Dim oDepth As APIPlus.MarketDepth = moGridController.ExpiryGroup.UnderlyingMarket.Reference.GetDepth()
					oPrice = oDepth.DisplayBestOffer.Price
					Dim oOfferPrice As Price? = oDepth.DisplayBestOffer.Price

					' Both price checks here read the best offer, so on this side only an offer
					' price has to exist.
					If oOfferPrice.HasValue AndAlso oPrice.HasValue AndAlso (sender Is btnFutBestOfferPrice OrElse sender Is btnFutBestOfferSize) Then
						bOfferSide = True
						If sender Is btnFutBestOfferSize Then
							bJoin = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinSize
						ElseIf sender Is btnFutBestOfferPrice Then
							bJoin = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinPrice
						End If
					End If

					If bOfferSide.HasValue And bJoin.HasValue Then eBuySell = modOptions.GetBuySell(bOfferSide.Value, Not (e.Button = MouseButtons.Left), bJoin.Value)

					If eBuySell <> BuySell.Undefined AndAlso oPrice.HasValue Then
						Dim oSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionSheet, OrderSourceMethod.Unknown)
						' Unlike the bid handler, the rectangle starts at the price button's
						' location, still spanning the width of both offer buttons.
						rectBounds = New Rectangle(tsFutures.PointToScreen(btnFutBestOfferPrice.Bounds.Location), New Size(btnFutBestOfferPrice.Bounds.Size.Width + btnFutBestOfferSize.Bounds.Size.Width, btnFutBestOfferPrice.Bounds.Size.Height))
						oSubmit.Add(GlobalCore.Account, oDepth.Market, eBuySell, PriceType.Limit, TimeType.Normal, iQuantity, oPrice, Nothing, OpenClose.Undefined, "", Nothing, Nothing, GlobalCore.IsPrimaryUser, 0, "", 0)
						Dim bConfirm As Boolean = True
						If GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.None Then bConfirm = False
						Dialogs.PriceConfirm(Me.ParentForm, oDepth.Market, oPrice, rectBounds, oSubmit, iPricePromptLevels, tsFutures.Font, eBuySell = BuySell.Sell, bConfirm)
					Else
						GlobalCore.NewContractWindow(Nothing, oDepth.Market.Contract, oDepth.Market.MarketID, "", iQuantity, "")
					End If
				End If
			Catch ex As Exception
				modTrace.TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		''' <summary>
		''' The shared ttTips component follows the global ShowTooltips option. The four strips'
		''' built-in item tooltips are switched off, so the strips themselves do not show the texts
		''' assigned by the helpers below.
		''' </summary>
		Private Sub SetAllToolTips()
			ttTips.Active = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
			tsControls.ShowItemToolTips = False
			tsOptionSheetControls.ShowItemToolTips = False
			tsFutures.ShowItemToolTips = False
			tsMonths.ShowItemToolTips = False
			SetToolTipsForTSControls()
			SetToolTipsForTSMain()
			SetToolTipsForTSOptionSheetControls()
			SetToolTipForTSFutures()
		End Sub

		''' <summary>
		''' Each text is looked up through ResourceManager, using the English text as its key under
		''' this control's type, and then wrapped to CharactersPerLine by SplitToolTip. Only this
		''' helper traps and traces its own exceptions.
		''' </summary>
		Private Sub SetToolTipsForTSControls()
			Try
				wsbNew.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Create other new windows for this contract.")
				wsbNew.ToolTipText = modGlobal.SplitToolTip(wsbNew.ToolTipText, CharactersPerLine)
				btnModelManagement.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Open Model Management for this contract.")
				btnModelManagement.ToolTipText = modGlobal.SplitToolTip(btnModelManagement.ToolTipText, CharactersPerLine)
				lblSeries.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Series currently applied.  To adjust press the 'Model Management' button found in the upper left side of the option sheet window  and then the 'Series' tab. ")
				lblSeries.ToolTipText = modGlobal.SplitToolTip(lblSeries.ToolTipText, CharactersPerLine)
			Catch ex As Exception
				modTrace.TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		Private Sub SetToolTipsForTSMain()
			' Same lookup-then-wrap pattern for the main strip's centre button and description
			' label.
			btnCenterSheet.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Center:  Press to center the sheet on the ATM (at the money) strike")
			btnCenterSheet.ToolTipText = modGlobal.SplitToolTip(btnCenterSheet.ToolTipText, CharactersPerLine)
			lblShortDescription.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Short description of contract, month and year.")
			lblShortDescription.ToolTipText = modGlobal.SplitToolTip(lblShortDescription.ToolTipText, CharactersPerLine)
		End Sub

		Private Sub SetToolTipsForTSOptionSheetControls()
			' Tooltips for the sheet price, futures adjust, volatility, straddle, DTE, expiry and
			' sheet move and remove controls, each localized and then wrapped.
			btnSheetFuturesDataType.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Sheet Price Type:  Used for calculation method of theoreticals.")
			btnSheetFuturesDataType.ToolTipText = modGlobal.SplitToolTip(btnSheetFuturesDataType.ToolTipText, CharactersPerLine)
			btnIncreaseSheetFutures.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Increase manually this month's Futures Price  (by the Futures Increment)")
			btnIncreaseSheetFutures.ToolTipText = modGlobal.SplitToolTip(btnIncreaseSheetFutures.ToolTipText, CharactersPerLine)
			btnSheetPrice.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Sheet Price:  Price being used for calculating theoreticals.")
			btnSheetPrice.ToolTipText = modGlobal.SplitToolTip(btnSheetPrice.ToolTipText, CharactersPerLine)
			btnDecreaseSheetFutures.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Decrease manually this month's Futures Price  (by the Futures Increment)")
			btnDecreaseSheetFutures.ToolTipText = modGlobal.SplitToolTip(btnDecreaseSheetFutures.ToolTipText, CharactersPerLine)
			btnVolByIncrTickUp.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Increase volatility by the volatility increment.  Press on the Volatlity button to set increment.")
			btnVolByIncrTickUp.ToolTipText = modGlobal.SplitToolTip(btnVolByIncrTickUp.ToolTipText, CharactersPerLine)
			btnCruxVolatility.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Configure using  'Model Management' button found on the left side of the toolbar.  ")
			btnCruxVolatility.ToolTipText = modGlobal.SplitToolTip(btnCruxVolatility.ToolTipText, CharactersPerLine)
			' With AutoToolTip off, the item shows its ToolTipText rather than falling back to its
			' own Text.
			btnVolByIncrTickDown.AutoToolTip = False
			btnVolByIncrTickDown.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Decrease volatility by the volatility increment.  Press on the Volatlity button to set increment.")
			btnVolByIncrTickDown.ToolTipText = modGlobal.SplitToolTip(btnVolByIncrTickDown.ToolTipText, CharactersPerLine)
			btnATMStraddlePrice.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "At the Money Straddle:  Press to adjust")
			btnATMStraddlePrice.ToolTipText = modGlobal.SplitToolTip(btnATMStraddlePrice.ToolTipText, CharactersPerLine)
			' The longest text in the sheet; it is wrapped like the others and given its own
			' AutoPopDelay just below.
			lblDTE.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Days to Expiry:  If days are adju/r/nsted then the background color changes to green:  The amount of the adjustment is dispalyed in the parenthesis or an 'M' will appear if the DTE is manually overwritten.  To the change the series 'adjust dte': press the 'Model Management' button found in the upper left side of the option sheet window and then the 'Model' tab.  To the change the month 'manual dte' override: press the 'Model Management' button found in the upper left side of the option sheet window, choose the month and then the 'Advanced' tab.  To the change the global 'adjust dte': press properties button on the 'main window' button and then in Options > General > 'Time' Group > 'Adjust DTE' parameter. ")
			lblDTE.ToolTipText = modGlobal.SplitToolTip(lblDTE.ToolTipText, CharactersPerLine)
			lblDTE.AutoPopDelay = 8000
			lblRealExpiryDate.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Expiry Date.")
			lblRealExpiryDate.ToolTipText = modGlobal.SplitToolTip(lblRealExpiryDate.ToolTipText, CharactersPerLine)
			btnRemoveSheet.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Remove this option sheet.")
			btnRemoveSheet.ToolTipText = modGlobal.SplitToolTip(btnRemoveSheet.ToolTipText, CharactersPerLine)
			' The move buttons' wording follows the layout: Horizontal gives up and down, and any
			' other layout gives left and right. The text is set only when this runs, so a later
			' layout change does not alter it.
			If SheetLayout = OptionSheetLayoutType.Horizontal Then
				btnMoveSheetUp.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Move sheet up.")
			Else
				btnMoveSheetUp.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Move sheet to the left.")
			End If
			btnMoveSheetUp.ToolTipText = modGlobal.SplitToolTip(btnMoveSheetUp.ToolTipText, CharactersPerLine)
			If SheetLayout = OptionSheetLayoutType.Horizontal Then
				btnMoveSheetDown.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Move sheet down.")
			Else
				btnMoveSheetDown.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Move sheet to the right.")
			End If
			btnMoveSheetDown.ToolTipText = modGlobal.SplitToolTip(btnMoveSheetDown.ToolTipText, CharactersPerLine)
		End Sub

		Private Sub SetToolTipForTSFutures()
			' Tooltips for the underlying futures strip: market state, contract month button, net
			' change and settlement.
			lblFutMode.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "The state of the underlying futures market.")
			lblFutMode.ToolTipText = modGlobal.SplitToolTip(lblFutMode.ToolTipText, CharactersPerLine)
			btnFutMonth.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "The underlying futures market. Press to create a ladder.")
			btnFutMonth.ToolTipText = modGlobal.SplitToolTip(btnFutMonth.ToolTipText, CharactersPerLine)
			lblFutNetChange.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "This futures expiry's net change.")
			lblFutNetChange.ToolTipText = modGlobal.SplitToolTip(lblFutNetChange.ToolTipText, CharactersPerLine)
			lblFutSettle.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "This futures expiry's settlement price.")
			lblFutSettle.ToolTipText = modGlobal.SplitToolTip(lblFutSettle.ToolTipText, CharactersPerLine)
		End Sub

		''' <summary>
		''' Reads the time to expiry in days from the profile's model. A model that returns no value
		''' yields 1, and an exception is traced and yields 0, so the Nullable result always has a
		''' value. For example, a model time of 12.5 days returns 12.5.
		''' </summary>
		Public ReadOnly Property DTE() As Double?
			Get
				Dim dDays As Double = 0
				Try
					Dim dTimeInDays As Double? = moGridController.Profile.Model.GetTimeInDays(False)
					If dTimeInDays.HasValue Then
						dDays = dTimeInDays.Value
					Else
						dDays = 1
					End If
				Catch ex As Exception
					Tracing.ErrorTrace("frmOptionSheet.moGridController.DynamicDataHandler.TimeInDays.Value(), Error: {0}", ex)
				End Try
				Return dDays
			End Get
		End Property

		''' <summary>
		''' Passes through the controller's config without a check on the controller, unlike the
		''' properties below that test it first.
		''' </summary>
		Public ReadOnly Property SheetConfig() As Config.SheetConfig
			Get
				Return moGridController.Config
			End Get
		End Property

		Public ReadOnly Property ContractExpiry() As APIPlus.ContractExpiry
			Get
				Return moContractExpiry
			End Get
		End Property

		' Display hide
		Public Shadows Property Visible() As Boolean
			Get
				Return MyBase.Visible
			End Get
			Set(value As Boolean)
				' Repeating the current value returns at once, so data subscriptions are never
				' doubled or released twice.
				If MyBase.Visible = value Then
					Return
				End If

				' Subscribes before the control becomes visible and unsubscribes before it is
				' hidden, so a shown sheet is always backed by live data.
				If (value) Then
					Subscribe()
				Else
					Unsubscribe()
				End If

				MyBase.Visible = value
			End Set
		End Property

		' Public indicator to external classes that the layout change is finished

		Public Property LayoutChangeIsFinished() As Boolean
			Get
				Return mblnLayoutChangeIsFinished
			End Get
			Set(value As Boolean)
				mblnLayoutChangeIsFinished = value
			End Set
		End Property

		''' <summary>
		''' Without a sheet config the getter reports True. The setter returns early, without
		''' raising the event, only when a config exists and already holds the value.
		''' </summary>
		Public Property ExpandAllToolStrips() As Boolean
			Get
				If Not SheetConfig Is Nothing Then
					Return SheetConfig.ExpandAllToolStrips
				End If

				Return True
			End Get
			Set(value As Boolean)
				If Not SheetConfig Is Nothing Then
					If SheetConfig.ExpandAllToolStrips = value Then
						Return
					End If

					' Storing the flag comes first, because UpdateExpandToolbar and DisplayRefresh
					' read the new value.
					SheetConfig.ExpandAllToolStrips = value
					UpdateExpandToolbar()
					DisplayRefresh()
				End If

				' Runs even when there is no sheet config, so listeners are told the layout change
				' finished whether or not anything changed.
				mblnLayoutChangeIsFinished = True
				RaiseEvent LayoutChangeFinished(Me)
			End Set
		End Property

		''' <summary>
		''' Declared Nullable but always returns a value: False when there is no controller,
		''' otherwise the controller's IsBuilt.
		''' </summary>
		Public ReadOnly Property IsBuilt() As Boolean?
			Get
				Dim bIsBuilt As Boolean = False

				If Not moGridController Is Nothing Then
					bIsBuilt = moGridController.IsBuilt
				End If

				Return bIsBuilt
			End Get
		End Property

		''' <summary>
		''' Defaults to Horizontal when there is no controller yet.
		''' </summary>
		Public Property SheetLayout() As OptionSheetLayoutType
			Get
				If Not moGridController Is Nothing Then
					Return moGridController.Config.Layout
				End If
				Return OptionSheetLayoutType.Horizontal
			End Get
			Set(ByVal value As OptionSheetLayoutType)
				If Not moGridController Is Nothing Then
					If moGridController.Config.Layout = value Then
						Return
					End If

					' A layout change rebuilds the whole sheet for the current account and
					' contract expiry before refreshing the display. An unchanged value returns
					' before any rebuild and without raising LayoutChangeFinished.
					moGridController.Config.Layout = value
					moGridController.BuildSheet(GlobalCore.Account, moContractExpiry)
					DisplayRefresh()
				End If

				mblnLayoutChangeIsFinished = True
				RaiseEvent LayoutChangeFinished(Me)
			End Set
		End Property

		''' <summary>
		''' Recomputed and cached in msShortDescription on every read: contract ID plus the
		''' formatted expiry date, or "N/A" when there is no controller or no expiry date.
		''' </summary>
		Public ReadOnly Property ShortDescription() As String
			Get
				If Not moGridController Is Nothing AndAlso moGridController.ExpiryDate.HasValue Then
					msShortDescription = String.Format("{0} {1}", moGridController.Contract.ContractID, modGlobal.GetExpiryDateDisplay(moGridController.ExpiryDate.Value))
				Else
					msShortDescription = "N/A"
				End If
				Return msShortDescription
			End Get
		End Property

		Public ReadOnly Property IsFitAndCenterComplete() As Boolean
			Get
				Return mbFitAndCenterComplete
			End Get
		End Property

		Private Sub flpToolstripPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles flpToolstripPanel.Resize
			UpdateFlowPanelSize()
		End Sub

		Private Sub UpdateFlowPanelSize()
			Try
			Catch ex As Exception
				modTrace.TraceException(TraceLevel.Error, ex, "", "")
			End Try
		End Sub

		' Handle the size changed event by updating the minimum widths
		Private Sub OptionSheetGrid_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
			SetToolStripMinimumWidths()
		End Sub

		' Force the minimum width of the tool strips to be at least 1
		Private Sub SetToolStripMinimumWidths()
			Dim ctl As Control
			For Each ctl In flpToolstripPanel.Controls
				' Check that we are a tool strip and not the months tool strip.
				Dim ts As T4Chart.Controls.ToolStripEx = TryCast(ctl, T4Chart.Controls.ToolStripEx)
				If Not ts Is Nothing AndAlso ts.Name <> tsMonths.Name Then
					' Get the width of the tool strip
					Dim iWidth As Integer = 0
					For Each item As ToolStripItem In ts.Items
						If item.Visible Then
							iWidth += item.Margin.Horizontal + item.Width
						End If
					Next
					' Add padding and force a minimum
					iWidth = Math.Max(iWidth + ts.Padding.Horizontal + 3, 1)
					' Set the minimum size
					ts.MinimumSize = New Size(iWidth, ts.MinimumSize.Height)
				End If
			Next
		End Sub

		''' <summary>
		''' Ignores an empty or non-numeric string. Otherwise the text is parsed with the underlying
		''' market's display format and applied through SetStaticFuturesPrice; for example, "101.5"
		''' becomes that market's Price for 101.5.
		''' </summary>
		Private WriteOnly Property StaticFuturesPriceText() As String
			Set(ByVal value As String)
				If value <> "" And IsNumeric(value) Then
					SetStaticFuturesPrice(Price.FromDisplay(moContractExpiry.UnderlyingMarket, value))
				End If
			End Set
		End Property
	End Class

End Namespace
