' Shows the option strikes of one expiry of a contract in a grid, one row per strike with its call
' and put markets side by side. DisplayMarkets rebuilds the rows for a chosen expiry, keyed by
' strike cash value. It then hooks that expiry's underlying futures market through
' SelectUnderlyingFuturesMarket, whose price updates fill the summary. Until a scroll succeeds
' (mbInitialScrollToComplete), each update retries scrolling to the strike nearest the underlying
' price. OptionGridRow2 flattens its two markets into an object array laid out by ColumnDataIndex
' and raises MarketUpdate when either market changes. Toolbar handlers print, copy or export the
' grid and open related windows for the same contract.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Plugin
Imports DALLEDEX.T4Controls
Imports DALLEDEX.T4Controls.Controls
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen
Imports DALLEDEX.T4Screen2.ChartFilesPicker

Namespace OptionBoard2
Partial Public Class OptionBoardGrid2
    Inherits ctlCoreBase
    Implements ISettings

#Region "Member Variables"

    ' True when the initial scroll to either the row nearest the top strike of the que bid thing has been scrolled (always, in the case of top strike)

#End Region

#Region "Opening/Closing"
    ''' <summary>
    ''' Orders expiry tabs by the integer stored in each tab's Tag, which is the expiry key that
    ''' DisplayMarkets and ScrollToStrikeClosestToUnderlying pass to moContract.Expiries.
    ''' </summary>
    Private Class OptionBoardTabComparer
        Implements IComparer(Of TabItem)

        ''' <summary>
        ''' With tags 3 and 7 this returns a negative value, so tab 3 sorts first. The -1 start
        ''' value is returned when either tab or tag is missing, or when the cast fails and the
        ''' exception is traced.
        ''' </summary>
        Public Function Compare(ByVal x As TabItem, ByVal y As TabItem) As Integer Implements IComparer(Of TabItem).Compare
            Dim lResult As Integer = -1
            Try
                If x IsNot Nothing AndAlso y IsNot Nothing AndAlso x.Tag IsNot Nothing AndAlso y.Tag IsNot Nothing Then
                    Dim lY1 As Integer = DirectCast(x.Tag, Integer)
                    Dim lY2 As Integer = DirectCast(y.Tag, Integer)
                    lResult = lY1.CompareTo(lY2)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.[Error], ex, "", "")
            End Try
            Return lResult
        End Function
    End Class

    Public Delegate Sub LoadedEventHandler(ByVal pbSuccess As Boolean)
#End Region
#Region "Displaying Markets"
#Region "Current Expiry Row Data"
    ' Display the markets of the selected expiry.
    Private Sub DisplayMarkets(ByVal expirydate As Integer)
        Try
            ' Updates and sorting are suspended while every row is removed and re-added, and the
            ' Finally block always resumes them. This keeps the grid from repainting and
            ' re-sorting once per row.
            pgMarkets.BeginUpdate()
            pgMarkets.BeginSort()
            Try
                mhashGridRows.Clear()
                mobSummary.Clear()
                ' The flag is reset here so that later underlying price updates keep retrying the
                ' at-the-money scroll for the new expiry until one succeeds.
                mbInitialScrollToComplete = False
                For Each lRow As GridRow In pgMarkets.Rows.VisibleRows
                    ' The Tag column holds the OptionGridRow2 object itself, because ToArray puts
                    ' Me there. This is how a grid row leads back to its row object.
                    Dim lRowData As OptionGridRow2 = DirectCast(lRow(OptionGridRow2.ColumnDataIndex.Tag), OptionGridRow2)
                    RemoveOptionGridRow(lRowData)
                    pgMarkets.RemoveRow(lRow, False)
                Next
                Dim lExpiry As ContractExpiry = moContract.Expiries(expirydate)
                If lExpiry IsNot Nothing Then
                    For Each lExpiryStrike As ContractExpiryStrike In lExpiry
                        ' Rows are keyed by strike cash value, so two strikes with the same cash
                        ' value share one row and the first one seen is kept. For example, strikes
                        ' at cash 100 and 100 yield a single row built from the first strike's
                        ' markets.
                        Dim lOptionGridRow2 As OptionGridRow2 = CType(mhashGridRows(lExpiryStrike.StrikeCash), OptionGridRow2)
                        If lOptionGridRow2 Is Nothing Then
                            ' The StrikeCash value is passed as the constructor's strikevalue, so
                            ' the row's StrikeValue and StrikeCash columns both come from it.
                            lOptionGridRow2 = New OptionGridRow2(moContract, lExpiry.ExpiryDateDisplay, Price.ToStrikeDisplay(lExpiryStrike.CallOrPutMarket.GetUnderlyingOrSelf, lExpiryStrike.StrikePrice), lExpiryStrike.StrikeCash, lExpiryStrike.LastTradingDate, lExpiryStrike.CallMarket, lExpiryStrike.PutMarket)
                            mhashGridRows.Add(lExpiryStrike.StrikeCash, lOptionGridRow2)
                        End If
                    Next
                End If
                For Each lOptionGridRow2 As OptionGridRow2 In mhashGridRows.Values()
                    AddOptionGridRow(lOptionGridRow2)
                Next
                ' This runs after the rows exist, because its immediate depth push can call
                ' ScrollToStrikeClosestToUnderlying, and that scroll needs the rows.
                SelectUnderlyingFuturesMarket(expirydate)
            Catch lException As Exception
                TraceException(TraceLevel.Error, lException, "", "")
            Finally
                pgMarkets.EndSort()
                pgMarkets.EndUpdate()
            End Try
            ' A strike handed over from outside takes priority over the at-the-money scroll and is
            ' used only once, since it is cleared afterwards. If no row matches, the flag stays
            ' False and later underlying updates can still scroll to the underlying.
            If msTopStrike <> "" Then
                ' If bid has been selected in the QueBidBoard, ensure this row is selected and scrolled to.
                Dim lRow As GridRow = pgMarkets.FindRow(msTopStrike)
                If lRow IsNot Nothing Then
                    ' The row is focused only when keyboard ticket entry is on, so keyboard order
                    ' entry starts from the requested strike.
                    If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then pgMarkets.FocusRow(lRow)
                    pgMarkets.ScrollToRow(lRow)
                    mbInitialScrollToComplete = True
                End If
                msTopStrike = ""
            Else
                ' Scroll to the row with the strike closest to the underlying.
                ScrollToStrikeClosestToUnderlying()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when exactly one row is selected, and gives back that row's object from
    ''' the Tag column. With no selection or several selected rows it returns False and sets the
    ''' argument to Nothing.
    ''' </summary>
    Private Function TryGetSelectedRow(ByRef optiongridrow As OptionGridRow2) As Boolean
        Dim lResult As Boolean = False
        Try
            Dim loSelectedRow() As DALLEDEX.T4Grid.GridRow = pgMarkets.SelectedRows
            If loSelectedRow.Length = 1 Then
                optiongridrow = DirectCast(loSelectedRow(0).Item(OptionGridRow2.ColumnDataIndex.Tag), OptionGridRow2)
                lResult = True
            Else
                optiongridrow = Nothing
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return lResult
    End Function

#End Region
#Region "Underlying Future Prices"
    ' Select a new underlying futures market, unhook the previous futures market
    ' and get the market sumary information and display on the screen.
    ' This is also where Underlying price data from Level2 / Level1 functionality can be handled.
    Private Sub SelectUnderlyingFuturesMarket(ByVal expirydate As Integer)
        Try
            ' The summary is cleared first, so the previous underlying's prices do not stay on
            ' screen when the new expiry has no underlying market.
            mobSummary.Clear()
            ' The handlers are detached from the old market and its depth subscription is dropped
            ' to none, so its updates no longer reach this board once the expiry changes.
            If moUnderlyingFutureMarket IsNot Nothing Then
                RemoveHandler moUnderlyingFutureMarket.MarketCheckSubscription, AddressOf moUnderlyingFutureMarket_MarketCheckSubscription
                RemoveHandler moUnderlyingFutureMarket.MarketDepthUpdate, AddressOf moUnderlyingFutureMarket_MarketDepthUpdate
                RemoveHandler moUnderlyingFutureMarket.MarketDetails, AddressOf moUnderlyingFutureMarket_MarketDetails
                moUnderlyingFutureMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.Level1)
                moUnderlyingFutureMarket = Nothing
            End If
            Dim lExpiry As ContractExpiry = moContract.Expiries(expirydate)
            If lExpiry IsNot Nothing Then
                Dim loMarket As Market = lExpiry.UnderlyingMarket
                If loMarket IsNot Nothing Then
                    moUnderlyingFutureMarket = loMarket
                    ' The handlers are attached before the subscription is requested, so updates
                    ' that the subscription triggers are not missed.
                    AddHandler moUnderlyingFutureMarket.MarketCheckSubscription, AddressOf moUnderlyingFutureMarket_MarketCheckSubscription
                    AddHandler moUnderlyingFutureMarket.MarketDetails, AddressOf moUnderlyingFutureMarket_MarketDetails
                    AddHandler moUnderlyingFutureMarket.MarketDepthUpdate, AddressOf moUnderlyingFutureMarket_MarketDepthUpdate
                    moUnderlyingFutureMarket.DepthSubscribe(CType(3, DepthBuffer), DepthLevels.Level1)
                    ' The market's current description, depth and trade are pushed at once, so the
                    ' summary fills without waiting for the next market event.
                    OnUnderlyingFutureMarketDepthUpdate(loMarket.Display.Description(True), loMarket.GetDepth(), loMarket.GetTrade())
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region
#Region "Displaying Properties menu"
    Private Sub tsbProperties_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbProperties.Click
        Dim loCoreForm As frmCore = TryCast(ParentForm, frmCore)
        If loCoreForm IsNot Nothing Then
            ' The properties panel opens only when this control is hosted in a frmCore. It is
            ' anchored at the toolbar button and edits both the display and column configuration
            ' of the grid.
            loCoreForm.DisplayProperties(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, pgMarkets, New DALLEDEX.T4Grid.Configuration.IConfigurable() {moDisplayConfig, moColumnConfig})
        End If
    End Sub
#End Region
#Region "Toolbar"
    ''' <summary>
    ''' Serves the split button and its menu items. Picking a menu item stores that item's name,
    ''' tooltip and image on the split button, so a later click on the button itself repeats the
    ''' last chosen action.
    ''' </summary>
    Private Sub ToolClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf sender Is ToolStripSplitButton = False Then
                Dim loToolStripItem As ToolStripBetterMenuItem = CType(sender, ToolStripBetterMenuItem)
                tssbTools.Tag = loToolStripItem.Name
                tssbTools.ToolTipText = loToolStripItem.ToolTipText
                tssbTools.AutoToolTip = True
                tssbTools.ImageResource = loToolStripItem.ImageResource
            End If
            Select Case CType(tssbTools.Tag, String)
                Case "Print"
                    ' The print dialog is placed just below the split button by adding its height
                    ' to its top edge.
                    pgMarkets.PrintDialog(ParentForm, PointToScreen(New Point(tssbTools.Bounds.X, tssbTools.Bounds.Y + tssbTools.Bounds.Height)))
                Case "Copy"
                    ' Copy and Excel use the selected expiry tab's caption as a title, so both do
                    ' nothing when no tab is selected.
                    If TabPicker1.SelectedTab IsNot Nothing Then modGlobal.GridToClipboard(pgMarkets, ParentForm, ResourceManager.GetResourceString(Me.GetType(), "Option Board"), TabPicker1.SelectedTab.Caption)
                Case "Excel"
                    If TabPicker1.SelectedTab IsNot Nothing Then OpenXMLUtil.GridToExcel(pgMarkets, ParentForm, ResourceManager.GetResourceString(Me.GetType(), "Option Board"), TabPicker1.SelectedTab.Caption)
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a related window for the same contract. Each case needs a contract and a selected
    ''' expiry tab, although only the history and advanced board windows receive the expiry caption.
    ''' </summary>
    Private Sub wsbNew_WindowClick(sender As Object, e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
        Try
            Select Case e.Window
                Case T4ClientWindow.OptionHistory
                    If moContract IsNot Nothing AndAlso TabPicker1.SelectedTab IsNot Nothing Then
                        GlobalCore.NewOptionHistoryWindow(Nothing, moContract, TabPicker1.SelectedTab.Caption)
                    End If
                Case T4ClientWindow.AdvOptionBoard
                    If moContract IsNot Nothing AndAlso TabPicker1.SelectedTab IsNot Nothing Then
                        GlobalCore.NewAdvancedOptionBoardWindow(Nothing, moContract, TabPicker1.SelectedTab.Caption, "")
                    End If
                Case T4ClientWindow.FastBoard
                    If moContract IsNot Nothing AndAlso TabPicker1.SelectedTab IsNot Nothing Then
                        GlobalCore.NewFastBoardWindow(Nothing, moContract)
                    End If
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region
#Region "Level 2/Level 1 Underlying Future Price Information"
    ''' <summary>
    ''' Runs when the subscription of the underlying market is being settled. The ByRef values are
    ''' passed through DepthSubscribeAtLeast together with this board's own minimum at Level1, so
    ''' this board keeps the depth it needs. Nothing changes once disposal has started.
    ''' </summary>
    Private Sub moUnderlyingFutureMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        If mbIsDisposing = False Then
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(CType(2, DepthBuffer), penDepthBuffer)
            penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels)
        End If
    End Sub

    ''' <summary>
    ''' Has the same signature as OnUnderlyingFutureMarketDepthUpdate, so GUIInvoke can call that
    ''' method again on the UI thread with the same three arguments.
    ''' </summary>
    Private Delegate Sub UnderlyingFutureMarketMarketDepthTradeDelegate(ByVal psDescription As String, ByVal poDepth As MarketDepth, ByVal poTrade As MarketTrade)

    ''' <summary>
    ''' Both handlers read the depth and trade again from the market instead of using the event
    ''' arguments, so the summary always shows the market's current state.
    ''' </summary>
    Private Sub moUnderlyingFutureMarket_MarketDepthUpdate(ByVal poMarket As DALLEDEX.APIPlus.Market, ByVal poDepth As DALLEDEX.APIPlus.MarketDepth)
        OnUnderlyingFutureMarketDepthUpdate(poMarket.Display.Description(True), poMarket.GetDepth, poMarket.GetTrade)
    End Sub

    Private Sub moUnderlyingFutureMarket_MarketDetails(ByVal poMarket As DALLEDEX.APIPlus.Market)
        OnUnderlyingFutureMarketDepthUpdate(poMarket.Display.Description(True), poMarket.GetDepth, poMarket.GetTrade)
    End Sub

    ''' <summary>
    ''' Single entry point for underlying price changes, called from market event threads and from
    ''' SelectUnderlyingFuturesMarket. Calls from other threads are re-posted to the grid's thread
    ''' before the summary and grid are touched.
    ''' </summary>
    Private Sub OnUnderlyingFutureMarketDepthUpdate(ByVal description As String, ByVal depth As MarketDepth, ByVal trade As MarketTrade)
        Try
            If mbIsDisposing = False Then
                If pgMarkets.InvokeRequired = True Then
                    GUIInvoke(Me, New UnderlyingFutureMarketMarketDepthTradeDelegate(AddressOf OnUnderlyingFutureMarketDepthUpdate), New Object() {description, depth, trade}, False)
                Else
                    With mobSummary
                        .MarketDescription = description
                        .LastTradePrice = Price.ToDisplay(trade.Market, trade.LastTrade.Price)
                        .LastTradeVolume = trade.LastTrade.Volume.ToString
                        .BestBidPrice = Price.ToDisplay(depth.Market, depth.BestBid.Price)
                        .BestOfferPrice = Price.ToDisplay(depth.Market, depth.BestOffer.Price)
                    End With
                    ' Each update retries the at-the-money scroll until one succeeds, because no
                    ' underlying price may be known when the expiry is first shown.
                    If mbInitialScrollToComplete = False Then ScrollToStrikeClosestToUnderlying()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Works out an underlying cash price and scrolls the row of the nearest strike to the middle
    ''' of the grid. The price is tried in order: last trade price, then the mid of best bid and
    ''' offer, then the previous settlement. For example, with no trade yet but a bid of 99 and an
    ''' offer of 101, the mid is used.
    ''' </summary>
    Private Sub ScrollToStrikeClosestToUnderlying()
        Try
            ' The selected tab's Tag is the expiry key, the same integer that DisplayMarkets
            ' received when the rows were built.
            Dim lExpiryIndex As Integer = DirectCast(TabPicker1.SelectedTab.Tag, Integer)
            Dim loContractExpiry As ContractExpiry = moContract.Expiries(lExpiryIndex)
            ' Get the CashPrice of the Underlying Futures Market
            Dim ldCash As Double? = GetAtTheMoneyCash(moUnderlyingFutureMarket, FuturesPriceCalculationType.FuturesLastTradePrice, FuturesPriceCalculationScopeType.Expiry)

            ' If the TypeT is "last" and there has been no last traded then try the best bid/offer.
            If ldCash Is Nothing Then
                ' Try the best bid/offer, then the settlement price.
                ldCash = GetAtTheMoneyCash(moUnderlyingFutureMarket, FuturesPriceCalculationType.FuturesBestBidBestOfferMid, FuturesPriceCalculationScopeType.Expiry)
            End If
            If ldCash Is Nothing Then
                ldCash = GetAtTheMoneyCash(moUnderlyingFutureMarket, FuturesPriceCalculationType.FuturesPrevSettlementPrice, FuturesPriceCalculationScopeType.Expiry)
            End If


            If loContractExpiry IsNot Nothing Then

                ' Get the closest strike item in Cash value that is closest to the underlying
                Dim loContractExpiryStrike As ContractExpiryStrike = loContractExpiry.GetClosestStrikeGroup(ldCash)
                If loContractExpiryStrike IsNot Nothing Then

                    ' The strike display string is built the same way as in DisplayMarkets, so
                    ' FindRow is looking for the same text that the row was created with.
                    Dim lsInstrumentDisplay As String = Price.ToStrikeDisplay(loContractExpiryStrike.CallOrPutMarket.GetUnderlyingOrSelf(), loContractExpiryStrike.StrikePrice)
                    ' Scroll to the matching Strike Display
                    pgMarkets.ScrollToRow(pgMarkets.FindRow(lsInstrumentDisplay), ScrollToRowMethod.Middle)
                    ' Once set, later underlying updates stop moving the grid, so the user's own
                    ' scrolling is not overridden.
                    mbInitialScrollToComplete = True
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

End Class

#Region "Option Grid Rows"
''' <summary>
''' Holds one strike of one expiry, with its call and put markets. Because the markets are declared
''' WithEvents, the Handles clauses below forward their updates as a single MarketUpdate event for
''' the whole row.
''' </summary>
Public Class OptionGridRow2
    Implements IDisposable

#Region "Event Stuff"
    Private WithEvents moCallMarket As Market
    Private WithEvents moPutMarket As Market

    Public Event MarketUpdate(ByVal poOptionGridRow As OptionGridRow2)
#End Region

#Region "Variables / Properties"
    ''' <summary>
    ''' Positions in the array that ToArray returns. The first 11 entries come from the strike row,
    ''' followed by 19 call entries and then 19 put entries, so CallOpen is 11 and PutOpen is 30.
    ''' This order must match ToArray and MarketToArray exactly.
    ''' </summary>
    Enum ColumnDataIndex As Integer
        UniqueID = 0
        Tag
        StrikeDisplay
        StrikeValue
        StrikeCash
        Currency
        ExpiryDate
        ExchangeID
        ContractID
        DaysRemaining
        LastTradingDate

        CallOpen
        CallHigh
        CallLow
        CallRange
        CallBestBidPrice
        CallBestBidVolume
        CallBestOfferPrice
        CallBestOfferVolume
        CallLastTradePrice
        CallTotalTradedVolume
        CallNetChange
        CallLastTradeVolume
        CallMarketMode
        CallLastSettlement
        CallLastTradingDate
        CallOpenInterest
        CallClearedVolume
        CallNetChangePercent
        CallMarketID

        PutOpen
        PutHigh
        PutLow
        PutRange
        PutBestBidPrice
        PutBestBidVolume
        PutBestOfferPrice
        PutBestOfferVolume
        PutLastTradePrice
        PutTotalTradedVolume
        PutNetChange
        PutLastTradeVolume
        PutMarketMode
        PutLastSettlement
        PutLastTradingDate
        PutOpenInterest
        PutClearedVolume
        PutNetChangePercent
        PutMarketID
    End Enum
    Private mstrUniqueID As String
    Private miIndex As Integer
    Private mstrStrikeDisplay As String = ""
    ''' <summary>
    ''' Holds the strike cash value given to the constructor. It is Nothing when no value was
    ''' supplied.
    ''' </summary>
    Private mdblStrikeValue As Double? = Nothing
    Private mstrExpiryDate As String
    Private mstrCurrency As String = ""
    Private mstrExchangeID As String = ""
    Private mstrContractID As String = ""
    Private meModel As OptionsMath.ModelType = OptionsMath.ModelType.Undefined
    Private moContract As Contract
    Private mdtLastTradingDate As DateTime
#End Region

#Region "Public Methods"
    Public Sub New(ByVal contract As Contract, ByVal expirydate As String, ByVal strikedisplay As String, ByVal strikevalue As Double?, ByVal lasttradingdate As DateTime, ByVal callmarket As Market, ByVal putmarket As Market)
        ' A new GUID per row gives each grid row a unique key in the UniqueID column.
        mstrUniqueID = Guid.NewGuid.ToString
        mstrStrikeDisplay = strikedisplay
        mstrExpiryDate = expirydate
        mdblStrikeValue = strikevalue
        mdtLastTradingDate = lasttradingdate
        moCallMarket = callmarket
        moPutMarket = putmarket
        ' With no contract the currency and identifier fields stay empty. ToArray still reads the
        ' contract's trade date, and an exception there is caught and traced, giving an empty row
        ' array.
        If contract IsNot Nothing Then
            moContract = contract
            mstrCurrency = moContract.Currency
            mstrContractID = moContract.ContractID
            mstrExchangeID = moContract.ExchangeID
        End If
    End Sub

    ''' <summary>
    ''' Assigning Nothing to WithEvents fields also detaches the Handles-clause handlers, so the
    ''' markets stop raising MarketUpdate through this row.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        moCallMarket = Nothing
        moPutMarket = Nothing
    End Sub
#End Region
    ''' <summary>
    ''' Returns 19 values in the order of the Call or Put columns of ColumnDataIndex. For a Nothing
    ''' market it returns 19 Nothing entries, so the put block still starts at index 30.
    ''' </summary>
    Private Function MarketToArray(ByVal poMarket As Market) As Object()
        Dim loResult(18) As Object
        If poMarket IsNot Nothing Then
            Dim loDepth As MarketDepth = poMarket.GetDepth
            Dim loTrade As MarketTrade = poMarket.GetTrade
            Dim loHighLow As MarketHighLow = poMarket.GetHighLow
            Dim loSettlement As MarketSettlement = poMarket.GetSettlement
            Dim lsImplied As String = ""
            ' An implied volume is shown in brackets, with a star in front when the market does
            ' not support implied orders. For example, an implied volume of 5 shows as "*(5)".
            If poMarket.IsOrderTypeSupported(OrderType.Implied) = False Then lsImplied = "*"

            Dim loPriceVolume As PriceVolume
            Dim loOfferPriceVolume As PriceVolume
            loPriceVolume = loDepth.DisplayBestBid
            loOfferPriceVolume = loDepth.DisplayBestOffer
            Dim lsBidDisplayPriceCell As String = ""
            Dim lsBidDisplayVolumeCell As String = ""
            If loPriceVolume.IsEmpty = False Then
                lsBidDisplayPriceCell = Price.ToDisplay(loPriceVolume.Market, loPriceVolume.Price)
                If loPriceVolume.Implied = True Then
                    lsBidDisplayVolumeCell = String.Format("{0}({1})", lsImplied, loPriceVolume.Volume)
                Else
                    lsBidDisplayVolumeCell = loPriceVolume.Volume.ToString
                End If
            End If
            Dim lsOfferDisplayPriceCell As String = ""
            Dim lsOfferDisplayVolumeCell As String = ""
            If loOfferPriceVolume.IsEmpty = False Then
                lsOfferDisplayPriceCell = Price.ToDisplay(loOfferPriceVolume.Market, loOfferPriceVolume.Price)
                If loOfferPriceVolume.Implied = True Then
                    lsOfferDisplayVolumeCell = String.Format("{0}({1})", lsImplied, loOfferPriceVolume.Volume)
                Else
                    lsOfferDisplayVolumeCell = loOfferPriceVolume.Volume.ToString
                End If
            End If

            ' Zero traded and last trade volumes stay blank instead of showing 0.
            Dim lsTradedVolumeDisplayCell As String = ""
            If loTrade.TotalTradedVolume > 0 Then lsTradedVolumeDisplayCell = loTrade.TotalTradedVolume.ToString

            Dim lsLastTradeVolumeCell As String = ""
            If loTrade.DisplayLastTradeVolume > 0 Then lsLastTradeVolumeCell = loTrade.DisplayLastTradeVolume.ToString

            loResult = New Object() {loHighLow.DisplayOpen, loHighLow.DisplayHigh, loHighLow.DisplayLow, loHighLow.DisplayRange, lsBidDisplayPriceCell, lsBidDisplayVolumeCell, lsOfferDisplayPriceCell, lsOfferDisplayVolumeCell, loTrade.DisplayLastTradePriceString, lsTradedVolumeDisplayCell, loTrade.DisplayNetChange, lsLastTradeVolumeCell, loDepth.Mode, loSettlement.DisplayLastSettlement, poMarket.LastTradingDate, loSettlement.DisplayOpenInterest, loSettlement.DisplayClearedVolume, loTrade.DisplayNetChangePercent, poMarket.MarketID}
        End If
        Return loResult
    End Function

    ''' <summary>
    ''' Concatenates the 11 strike fields with the call and put blocks, giving 49 values indexed by
    ''' ColumnDataIndex. If anything fails, the error is traced and an empty array is returned.
    ''' </summary>
    Public Function ToArray() As Object()
        Dim laResult As Object() = New Object(-1) {}
        Try
            ' Me fills the Tag column so that grid code can get back to this object. The nullable
            ' strike fills StrikeCash, while StrikeValue gets 0 when the strike is Nothing.
            ' DaysRemaining is the whole days from the contract's trade date to the last trading
            ' date, so dates 15 days apart give 15.
            Dim loRow() As Object = New Object() {mstrUniqueID,
                                                  Me,
                                                  mstrStrikeDisplay,
                                                  mdblStrikeValue.GetValueOrDefault(),
                                                  mdblStrikeValue,
                                                  mstrCurrency,
                                                  mstrExpiryDate,
                                                  mstrExchangeID,
                                                  mstrContractID,
                                                  mdtLastTradingDate.Subtract(moContract.GetTradeDate).Days,
                                                  mdtLastTradingDate
                                                  }
            Dim loCallRow() As Object = MarketToArray(moCallMarket)
            Dim loPutRow() As Object = MarketToArray(moPutMarket)

            Dim loResult(loRow.Length + loCallRow.Length + loPutRow.Length - 1) As Object
            loRow.CopyTo(loResult, 0)
            loCallRow.CopyTo(loResult, loRow.Length)
            loPutRow.CopyTo(loResult, loRow.Length + loCallRow.Length)

            laResult = loResult
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return laResult
    End Function
    Public ReadOnly Property UniqueID As String
        Get
            Return mstrUniqueID
        End Get
    End Property
    Public ReadOnly Property CallMarket As Market
        Get
            Return moCallMarket
        End Get
    End Property

    Public ReadOnly Property PutMarket As Market
        Get
            Return moPutMarket
        End Get
    End Property
    Public ReadOnly Property StrikeValue As Double?
        Get
            Return mdblStrikeValue
        End Get
    End Property
    Public ReadOnly Property StrikeDisplay As String
        Get
            Return mstrStrikeDisplay
        End Get
    End Property
    ''' <summary>
    ''' A depth change is forwarded only when its change buffer matches the depth buffer set in the
    ''' contract settings, which limits how often the grid refreshes. High/low and settlement
    ''' changes are always forwarded.
    ''' </summary>
    Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As DALLEDEX.APIPlus.Market, ByVal poDepth As DALLEDEX.APIPlus.MarketDepth) Handles moCallMarket.MarketDepthUpdate, moPutMarket.MarketDepthUpdate
        If poMarket.IsDepthBufferSet(GlobalCore.Settings.ContractSettings.QBDepthBuffer, poDepth.ChangeBuffer) Then RaiseEvent MarketUpdate(Me)
    End Sub

    Private Sub moMarket_MarketHighLow(ByVal poMarket As DALLEDEX.APIPlus.Market, ByVal poHighLow As DALLEDEX.APIPlus.MarketHighLow) Handles moCallMarket.MarketHighLow, moPutMarket.MarketHighLow
        RaiseEvent MarketUpdate(Me)
    End Sub

    Private Sub moMarket_MarketSettlement(ByVal poMarket As DALLEDEX.APIPlus.Market, ByVal poSettlement As DALLEDEX.APIPlus.MarketSettlement) Handles moCallMarket.MarketSettlement, moPutMarket.MarketSettlement
        RaiseEvent MarketUpdate(Me)
    End Sub
End Class
#End Region
End Namespace
