Imports DALLEDEX.APIPlus
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.T4Controls

Namespace Automation
    ''' <summary> Carries the configuration of a market alert that is to be submitted. </summary>
    Public Class SubmitMarketAlertEventArgs

#Region "METHODS"

        ''' <summary> Represents the ctor method of this class. </summary>
        ''' <param name="poMarket"> Represents an object of <see cref="Market"/> </param>
        Public Sub New(ByVal poMarket As Market, ByVal poPrice As Price, ByVal penPriceColumn As MarketLadder.ColumnType, ByVal penButtons As Windows.Forms.MouseButtons)
            Me.Market = poMarket

            Me.Config.ExchangeID = poMarket.Exchange.ExchangeID
            Me.Config.ContractID = poMarket.Contract.ContractID
            Me.Config.MarketID = poMarket.MarketID
            Me.Config.LastTradeSpread = GlobalCore.Host.Settings.LastTradeSpd
            Me.Config.ImpliedPriceDisplay = GlobalCore.Host.Settings.ImpliedPriceDisplay
            Me.Config.UseHeldSettlement = GlobalCore.Host.Settings.UseHeldSettlement
            Me.Config.TargetPrice = poPrice

            Dim mobjMD As MarketDepth = poMarket.GetDepth

            Dim mlngBestPrice As Price? = Nothing

            ' Both bid columns map to the best bid, both ask columns to the best offer, and Last
            ' and TS to the last traded price.
            Select Case penPriceColumn
                Case MarketLadder.ColumnType.Bid, MarketLadder.ColumnType.BestBidPrice
                    Me.Config.AlertOn = MarketAlertConfig.MarketValue.BestBidPrice

                    mlngBestPrice = mobjMD.DisplayBestBid.Price

                Case MarketLadder.ColumnType.Ask, MarketLadder.ColumnType.BestAskPrice
                    Me.Config.AlertOn = MarketAlertConfig.MarketValue.BestOfferPrice

                    mlngBestPrice = mobjMD.DisplayBestOffer.Price

                Case MarketLadder.ColumnType.Last, MarketLadder.ColumnType.TS
                    Me.Config.AlertOn = MarketAlertConfig.MarketValue.LastTradePrice

                    mlngBestPrice = mobjMD.Market.GetTrade.DisplayLastTradePrice

            End Select

            ' When the column is none of those listed, no reference price is read, so AlertOn and
            ' PriceComparison keep their MarketAlertConfig defaults.
            If mlngBestPrice IsNot Nothing Then
                ' A clicked price above the current value gives RisesAbove and one below gives
                ' FallsBelow; with the best bid at 100, a click at 102 gives RisesAbove and a click
                ' at 98 gives FallsBelow.
                If poPrice > mlngBestPrice Then
                    Me.Config.PriceComparison = MarketAlertConfig.PriceCompare.RisesAbove
                ElseIf poPrice < mlngBestPrice Then
                    Me.Config.PriceComparison = MarketAlertConfig.PriceCompare.FallsBelow
                Else
                    Me.Config.PriceComparison = MarketAlertConfig.PriceCompare.Hits
                End If
            End If

            Me.Config.TargetPrice = poPrice
        End Sub


        ''' <summary> Represents the ctor method of this class. </summary>
        ''' <param name="poMarket"> Represents an object of <see cref="Market"/> </param>
        Public Sub New(ByVal poMarket As Market, ByVal penAlertOn As MarketAlertConfig.MarketValue)
            Me.Market = poMarket

            Me.Config.ExchangeID = poMarket.Exchange.ExchangeID
            Me.Config.ContractID = poMarket.Contract.ContractID
            Me.Config.MarketID = poMarket.MarketID
            Me.Config.LastTradeSpread = GlobalCore.Host.Settings.LastTradeSpd
            Me.Config.ImpliedPriceDisplay = GlobalCore.Host.Settings.ImpliedPriceDisplay
            Me.Config.UseHeldSettlement = GlobalCore.Host.Settings.UseHeldSettlement

            Me.Config.AlertOn = penAlertOn

            ' Any other MarketValue only sets AlertOn, leaving the target and comparisons at their
            ' defaults.
            Select Case penAlertOn
                Case MarketAlertConfig.MarketValue.HighPrice
                    Me.Config.HighLowComparison = MarketAlertConfig.HighLowCompare.Changes
                    Me.Config.TargetPrice = poMarket.GetHighLow.HighPrice

                Case MarketAlertConfig.MarketValue.LowPrice
                    Me.Config.HighLowComparison = MarketAlertConfig.HighLowCompare.Changes
                    Me.Config.TargetPrice = poMarket.GetHighLow.LowPrice

                Case MarketAlertConfig.MarketValue.TotalTradedVolume
                    Me.Config.TotalTradedVolumeComparison = MarketAlertConfig.TotalTradedVolumeCompare.RisesAbove
                    ' The volume target starts at the current total traded volume.
                    Me.Config.TargetVolume = poMarket.GetTrade.TotalTradedVolume
                    Me.NeedsPrompt = True

            End Select

        End Sub


        ''' <summary> Represents the string representation of a market alert. </summary>
        Public Overrides Function ToString() As String
            ' PriceComparison is only set from a ladder click, so for high, low and volume alerts
            ' it shows its default value.
            Return $"Alert On: {Me.Config.AlertOn}, Comparison: {Me.Config.PriceComparison}, Target Price: {Me.Config.TargetPrice}"
        End Function

#End Region

#Region "PROPERTIES"

        ''' <summary> Represents the market the alert is for. </summary>
        Public Property Market() As Market

        ''' <summary> Represents current alert configuration settings. </summary>
        Public ReadOnly Property Config() As New MarketAlertConfig

        ''' <summary> Represents current alert detail settings. </summary>
        Public ReadOnly Property AlertConfig() As New AlertDetailConfig

        ''' <summary>
        ''' Only a total traded volume alert from the market-value constructor sets this to True.
        ''' </summary>
        Public Property NeedsPrompt As Boolean = False

#End Region

    End Class
End Namespace
