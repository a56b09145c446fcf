Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet

    ''' <summary>
    ''' The sheet control's life (construction on an expiry, Init, settings, disposal), its
    ''' refresh of the grid and toolstrips, the futures toolstrip, and the handlers of the
    ''' controller's events and of the toolstrip buttons.
    ''' </summary>
    Partial Friend Class OptionSheetGrid
        Inherits ctlCoreBase
        Implements APIPlus.ISettings

        ''' <summary>
        ''' Only fields, controllers and handlers are set up here, and no sheet is built until Init.
        ''' A Nothing expiry is stored as it is, and Init then skips the build.
        ''' </summary>
        Public Sub New(ByVal poContractExpiry As APIPlus.ContractExpiry)
            InitializeComponent()
            moContractExpiry = poContractExpiry
            ' This custom format has two fixed and two optional decimals: 0.5 shows as "0.50" and
            ' 0.123456 as "0.1235".
            strCruxVolatilityFormat = "{0:0.00##}"
            mstrDefaultModelManagementDisplay = ResourceManager.GetResourceString(Me.GetType(), "Model Management")
            ' The controller exists from the start, so settings loaded before Init reach its
            ' sheet configuration.
            moGridController = New OptionSheetGridController(OptionsGrid)
            moTabMonthsController = New TabMonthsController(tsMonths)
            ' Picking a month on the strip reaches TabMonths_MonthSelected, which rebuilds the
            ' sheet on that expiry.
            AddHandler moTabMonthsController.MonthSelected, AddressOf TabMonths_MonthSelected
            ' Each resize works out the toolstrips' minimum widths again from their visible items.
            AddHandler SizeChanged, AddressOf OptionSheetGrid_SizeChanged
        End Sub

        ''' <summary>
        ''' Builds the sheet for the expiry on the current account and sets up the toolstrips.
        ''' Runs after the settings and the window's layout values are applied.
        ''' </summary>
        Public Sub Init()
            ' One Try covers every step. A failure is traced and swallowed, and the steps after
            ' it, the caption update included, are skipped.
            Try
                SetAllToolTips()
                ' Without an expiry nothing is built, but the toolbar, refresh and caption steps
                ' below still run.
                If moContractExpiry IsNot Nothing Then
                    moTabMonthsController.Init(moContractExpiry)
                    ' The grid is hidden in the designer; it is shown before the sheet is built on it. Its window,
                    ' made while the sheet had none, is put on the sheet again (Mono leaves it on its parking window).
                    Controls.Remove(OptionsGrid)
                    Controls.Add(OptionsGrid)
                    OptionsGrid.BringToFront()
                    OptionsGrid.Visible = True
                    ' This builds on the current account. When the controller raises
                    ' BuildSheetComplete, its handler here updates the expand toolbar.
                    moGridController.BuildSheet(GlobalCore.Account, moContractExpiry)
                    wsbNew.ShowWindowMenus(ClientWindows.AllWindows, moContractExpiry.Contract)
                End If
                UpdateExpandToolbar()
                DisplayRefresh()
                ' The caption comes last, once ShortDescription can read the controller's expiry.
                RaiseCaptionChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub RaiseCaptionChanged()
            Dim sCaption As String = ShortDescription
            ' The event fires only on a change. After a build the text moves from "N/A" to the
            ' contract ID and expiry, while a second call with the same text raises nothing.
            If sCaption <> msCaption Then
                msCaption = sCaption
                RaiseEvent CaptionChanged(Me, sCaption)
            End If
        End Sub

        ''' <summary>
        ''' Writes the sheet's contract and expiry (as Options.Util reads them back) and its sheet
        ''' configuration. Nothing is written without a node.
        ''' </summary>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            If poNode Is Nothing Then Return
            Try
                ' Without an expiry, only the sheet configuration is written.
                If moContractExpiry IsNot Nothing Then
                    XMLUtil.SaveAttribute(poNode, "ExchangeID", moContractExpiry.Contract.ExchangeID)
                    XMLUtil.SaveAttribute(poNode, "ContractID", moContractExpiry.Contract.ContractID)
                    XMLUtil.SaveAttribute(poNode, "Expiry", moContractExpiry.ExpiryDate)
                End If
                ' A minimum save writes only the three identity attributes.
                If Not pblnMinimum AndAlso SheetConfig IsNot Nothing Then
                    T4Grid.Configuration.ConfigUtil.SaveConfigSettings(SheetConfig, poNode, False, True, Nothing, True)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            ' The settings go into the SheetConfig object the controller already holds, and
            ' nothing is rebuilt or refreshed here.
            If poNode Is Nothing OrElse SheetConfig Is Nothing Then Return
            Try
                T4Grid.Configuration.ConfigUtil.RestoreConfigSettings(SheetConfig, poNode, True, Nothing)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Refreshes the sheet and its toolstrips.</summary>
        Public Sub DisplayRefresh(Optional ByVal bestfit As Boolean = False)
            ' Dispose sets mbIsDisposed first, so a refresh requested after disposal stops here.
            If mbIsDisposed Then Return
            ' bestfit goes only to the controller. The toolstrip updates below run whether or not
            ' there is a controller.
            If moGridController IsNot Nothing Then moGridController.DisplayRefresh(bestfit)
            UpdateSheetToolStripGeneralDisplay()
            UpdateSheetToolStripOptionControllsDisplay()
            DisplayFuturesToolStrip()
        End Sub

        ''' <summary>
        ''' The size the sheet needs to show all its visible columns and rows below its toolstrips.
        ''' </summary>
        Public Function GetSize() As Size
            Dim liWidth As Integer = 0
            ' The height starts with the toolstrip panel, which sits above the grid.
            Dim liHeight As Integer = flpToolstripPanel.Height
            For Each c As T4Grid.GridColumn In OptionsGrid.Columns
                ' Hidden columns add nothing to the width.
                If c.Visible Then liWidth += c.Width
            Next
            If OptionsGrid.ColumnHeaderVisisble Then liHeight += OptionsGrid.ColumnHeaderHeight
            ' Only visible rows count. For example, a panel 50 high, a header of 20 and three rows
            ' of 18 give 124 before room for the scroll bar and borders is added.
            For Each r As T4Grid.GridRow In OptionsGrid.Rows.VisibleRows
                liHeight += r.Height
            Next
            ' Room for the borders and a scroll bar.
            Return New Size(Math.Max(liWidth + SystemInformation.VerticalScrollBarWidth + 4, flpToolstripPanel.PreferredSize.Width),
                            liHeight + SystemInformation.HorizontalScrollBarHeight + 4)
        End Function

        ''' <summary>The at-the-money straddle's theoretical price, in the strike's price format.</summary>
        Private Function TryGetATMStraddleDisplay(ByRef psText As String) As Boolean
            ' Any missing piece (handler, profile, ATM strike or its market, or the straddle
            ' value) returns False and leaves psText as it was. An exception is traced and also
            ' gives False.
            Try
                Dim loHandler As DynamicDataHandler = If(moGridController Is Nothing, Nothing, moGridController.DynamicDataHandler)
                If loHandler Is Nothing OrElse loHandler.Profile Is Nothing Then Return False
                Dim loATM As ContractExpiryStrike = Nothing
                If Not loHandler.TryGetATMStrikeGroup(loATM) OrElse loATM Is Nothing OrElse loATM.CallOrPutMarket Is Nothing Then Return False
                ' This is the volatility at the ATM strike for the current at-the-money cash
                ' price. It may be Nothing and is passed on as it is.
                Dim ldblVol As Double? = loHandler.Profile.VolCalc.GetVolatility(loATM.StrikeCash, loHandler.AtTheMoneyCash)
                ' The straddle comes from the profile's model as a cash value, at the same ATM
                ' cash and strike.
                Dim ldblStraddle As Double? = loHandler.Profile.Model.GetStraddleCash(loHandler.AtTheMoneyCash, loATM.StrikeCash, ldblVol, False)
                If Not ldblStraddle.HasValue Then Return False
                Dim loMarket As Market = loATM.CallOrPutMarket
                ' The cash value is turned into a price on the strike's market, then rounded to
                ' the PrecisionTheo setting.
                psText = Price.ToDisplayRounded(loMarket, Price.FromCash(loMarket, ldblStraddle.Value), SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                Return True
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Shows the underlying futures: mode, month, best bid and offer with sizes, net change
        ''' and settlement, each as the futures toolstrip settings (or ExpandAllToolStrips) say.
        ''' </summary>
        Private Sub DisplayFuturesToolStrip()
            Try
                ' When called off the control's thread, the call is posted to that thread and this
                ' pass returns.
                If Me.InvokeRequired Then
                    GUIInvoke(Me, New MethodInvoker(AddressOf DisplayFuturesToolStrip), Nothing, False)
                    Return
                End If
                Dim loMarket As Market = If(moContractExpiry Is Nothing, Nothing, moContractExpiry.UnderlyingMarket)
                ' With no underlying market the whole strip is hidden and its items are left
                ' untouched.
                tsFutures.Visible = loMarket IsNot Nothing
                If loMarket Is Nothing Then Return

                Dim loConfig = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FuturesToolStrip
                ' ExpandAllToolStrips shows every item, whatever the futures toolstrip settings
                ' say.
                Dim lbAll As Boolean = SheetConfig IsNot Nothing AndAlso SheetConfig.ExpandAllToolStrips
                Dim loDepth As MarketDepth = loMarket.Reference.GetDepth()

                SetText(btnFutMonth, loMarket.ToString())
                ' Without depth, the mode, bid and offer items keep their last text.
                If loDepth IsNot Nothing Then
                    SetText(lblFutMode, loDepth.Mode.ToString())
                    SetText(btnFutBestBidPrice, If(loDepth.DisplayBestBid.Price.HasValue, loDepth.DisplayBestBid.Display(), ""))
                    ' A size shows only when its price exists, so an empty side blanks both its
                    ' price and its size.
                    SetText(btnFutBestBidSize, If(loDepth.DisplayBestBid.Price.HasValue, loDepth.DisplayBestBid.Volume.ToString(), ""))
                    SetText(btnFutBestOfferPrice, If(loDepth.DisplayBestOffer.Price.HasValue, loDepth.DisplayBestOffer.Display(), ""))
                    SetText(btnFutBestOfferSize, If(loDepth.DisplayBestOffer.Price.HasValue, loDepth.DisplayBestOffer.Volume.ToString(), ""))
                End If
                Dim loTrade As MarketTrade = loMarket.Reference.GetTrade()
                SetText(lblFutNetChange, If(loTrade Is Nothing, "", loTrade.DisplayNetChange))
                Dim loSett As MarketSettlement = loMarket.Reference.GetSettlement()
                ' This is blank when there is no settlement or it has no value to display.
                SetText(lblFutSettle, If(loSett Is Nothing OrElse Not loSett.DisplaySettlement.HasValue, "", Price.ToDisplay(loMarket, loSett.DisplaySettlement)))

                lblFutMode.Visible = lbAll OrElse loConfig.ShowMarketMode
                btnFutMonth.Visible = lbAll OrElse loConfig.ShowMonth
                btnFutBestBidPrice.Visible = lbAll OrElse loConfig.ShowBidOffer
                btnFutBestOfferPrice.Visible = lbAll OrElse loConfig.ShowBidOffer
                btnFutBestBidSize.Visible = lbAll OrElse loConfig.ShowSize
                btnFutBestOfferSize.Visible = lbAll OrElse loConfig.ShowSize
                lblFutNetChange.Visible = lbAll OrElse loConfig.ShowNetChg
                lblFutSettle.Visible = lbAll OrElse loConfig.ShowSettle
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Text is only written when it changed, as elsewhere in the sheet.</summary>
        Private Shared Sub SetText(ByVal poItem As ToolStripItem, ByVal psText As String)
            ' VB's string <> treats Nothing and "" as equal, so an item with no text is not set to
            ' "".
            If poItem.Text <> psText Then poItem.Text = psText
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                ' mbIsDisposed is set before the controller is disposed, so handlers and refreshes
                ' that come later return early. A second Dispose skips this block.
                If disposing AndAlso Not mbIsDisposed Then
                    mbIsDisposed = True
                    If moGridController IsNot Nothing Then moGridController.Dispose()
                    If components IsNot Nothing Then components.Dispose()
                End If
            Finally
                ' This runs even when disposing the controller or the components throws.
                MyBase.Dispose(disposing)
            End Try
        End Sub

#Region "Controller events"

        Private Sub moGridController_UnderlyingMarketDepthUpdate(ByVal poMarket As APIPlus.ReferenceMarket, ByVal poDepth As APIPlus.MarketDepth) Handles moGridController.UnderlyingMarketDepthUpdate
            ' Off the UI thread, the handler invokes itself again there with the same arguments,
            ' and that second pass does the work.
            If mbIsDisposed Then Return
            If Me.InvokeRequired Then
                GUIInvoke(Me, New UnderlyingMarketDepthUpdateDelegate(AddressOf moGridController_UnderlyingMarketDepthUpdate), New Object() {poMarket, poDepth}, False)
                Return
            End If
            DisplayFuturesToolStrip()
            ' Depth updates also refresh the option controls strip, which the settlement handler
            ' below does not.
            UpdateSheetToolStripOptionControllsDisplay()
        End Sub

        Private Sub moGridController_UnderlyingMarketSettlement(ByVal poMarket As APIPlus.ReferenceMarket, ByVal poSettlement As APIPlus.MarketSettlement) Handles moGridController.UnderlyingMarketSettlement
            If mbIsDisposed Then Return
            If Me.InvokeRequired Then
                GUIInvoke(Me, New UnderlyingMarketSettlementDelegate(AddressOf moGridController_UnderlyingMarketSettlement), New Object() {poMarket, poSettlement}, False)
                Return
            End If
            DisplayFuturesToolStrip()
        End Sub

        Private Sub moGridController_DisplayRefreshed() Handles moGridController.DisplayRefreshed
            If Not mbIsDisposed Then UpdateSheetToolStripOptionControllsDisplay()
        End Sub

        Private Sub moGridController_BuildSheetComplete() Handles moGridController.BuildSheetComplete
            ' Each finished build updates the expand toolbar.
            If Not mbIsDisposed Then UpdateExpandToolbar()
        End Sub

        Private Sub moGridController_CenterAndBestFitComplete() Handles moGridController.CenterAndBestFitComplete
            ' The flag is set before the event, so a listener that reads IsFitAndCenterComplete
            ' sees True.
            mbFitAndCenterComplete = True
            RaiseEvent FitAndCenterComplete(Me)
        End Sub

        ''' <summary>Another month picked on the months strip: the sheet shows that expiry.</summary>
        Private Sub TabMonths_MonthSelected(ByVal poContractExpiry As APIPlus.ContractExpiry)
            ' Nothing, or the very same expiry object, is ignored. The test is by reference, so a
            ' different object for the same expiry still rebuilds.
            If poContractExpiry Is Nothing OrElse poContractExpiry Is moContractExpiry Then Return
            moContractExpiry = poContractExpiry
            ' This rebuilds on the current account, then refreshes and updates the caption in the
            ' same order as Init.
            moGridController.BuildSheet(GlobalCore.Account, moContractExpiry)
            DisplayRefresh()
            RaiseCaptionChanged()
            ' The flag is set before the event, so listeners that read LayoutChangeIsFinished see
            ' True.
            mblnLayoutChangeIsFinished = True
            RaiseEvent LayoutChangeFinished(Me)
        End Sub

#End Region

#Region "Toolstrip buttons"

        Private Sub btnRemoveSheet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveSheet.Click
            RaiseEvent RemoveSheet(Me)
        End Sub

        Private Sub btnCenterSheet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCenterSheet.Click
            CenterSheet()
        End Sub

        Private Sub btnModelManagement_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnModelManagement.Click
            ' Model Management shares the volatility button's click handler.
            VolatilityToolstripButton_Click(sender, e)
        End Sub

        Private Sub btnIncreaseSheetFutures_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnIncreaseSheetFutures.Click
            ' The increase button passes True and the decrease button passes False.
            IncrementFuturesPrice(True)
        End Sub

        Private Sub btnDecreaseSheetFutures_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDecreaseSheetFutures.Click
            IncrementFuturesPrice(False)
        End Sub

        ''' <summary>The price type button returns a sheet on a static price to live futures.</summary>
        Private Sub btnSheetFuturesDataType_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSheetFuturesDataType.Click
            SetProfileFuturesToLive()
        End Sub

        ''' <summary>
        ''' The sheet price asks for a price of the underlying: the sheet then calculates from it
        ''' (its static price, until the price type button goes back to live futures).
        ''' </summary>
        Private Sub btnSheetPrice_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnSheetPrice.MouseUp
            Try
                ' Without an underlying market, no input box opens.
                If moContractExpiry Is Nothing OrElse moContractExpiry.UnderlyingMarket Is Nothing Then Return
                Dim loInput As New frmInput
                ' The box opens under the button's bottom-left corner, in screen coordinates. The
                ' typed text goes to StaticFuturesPriceText, which ignores empty or non-numeric
                ' input.
                loInput.Display(ParentForm, tsOptionSheetControls.PointToScreen(New Point(btnSheetPrice.Bounds.Left, btnSheetPrice.Bounds.Bottom)),
                                ResourceManager.GetResourceString(Me.GetType(), "Sheet Price"), moContractExpiry.UnderlyingMarket.ToString(),
                                Sub(s) StaticFuturesPriceText = s)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The futures mode label shows the mode as an image: a click tells it in words.</summary>
        Private Sub lblFutMode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFutMode.Click
            If moContractExpiry Is Nothing OrElse moContractExpiry.UnderlyingMarket Is Nothing Then Return
            Dialogs.Tip(ParentForm, String.Format("{0}: {1}", moContractExpiry.UnderlyingMarket, lblFutMode.Text), 2000)
        End Sub

        Private Sub wsbNew_WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
            If moContractExpiry Is Nothing Then Return
            ' The menu item's market is used if it has one, otherwise the expiry's underlying
            ' market.
            Dim loMarket As Market = If(e.Market, moContractExpiry.UnderlyingMarket)
            ' When neither market exists, the market ID is an empty string.
            Dim lsMarketID As String = If(loMarket IsNot Nothing, loMarket.MarketID, "")
            Select Case e.Window
                ' The contract window has its own call, and every other window type goes through
                ' NewWindow.
                Case T4ClientWindow.Contract : GlobalCore.NewContractWindow(Nothing, moContractExpiry.Contract, lsMarketID, "", Nothing, "")
                Case Else : GlobalCore.NewWindow(e.Window, moContractExpiry.Contract, lsMarketID, Nothing, Nothing)
            End Select
        End Sub

#End Region

    End Class

End Namespace
