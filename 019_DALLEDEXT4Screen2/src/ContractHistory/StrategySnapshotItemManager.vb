' Keeps a contract's skew feed and its underlying futures markets subscribed while strategy
' snapshot items are built from traded markets. Init hooks the contract's series-change and
' skew-request events and subscribes skew when the trade series is automatic. It then takes the
' underlying's outright market list and, once that list is complete (at Init or later through its
' completion event), subscribes full market depth for every market in it. Init must run before
' anything is subscribed, and Dispose unhooks the contract and ends the market-depth subscription.
Option Strict On
Option Explicit On
Option Infer Off

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionStrategies

Namespace ContractHistory
    Public Class StrategySnapshotItemManager
        Implements IDisposable

        Friend Event StrategyItemCalculation(ByVal trade As MarketHistoryTrade, ByVal strategyitem As StrategySnapshotItem)
        Private moUnderlyingContract As Contract
        Private moContract As Contract
        Private WithEvents moUnderlyingFuturesList As MarketList = Nothing
        Private WithEvents moMarketListSubscription As MarketListSubscription = Nothing
        Private mbIsDisposed As Boolean

#Region " All the crap to dispose "
        ''' <summary>
        ''' Removing the handlers before adding them keeps a repeated Init on the same contract from
        ''' attaching each handler twice.
        ''' </summary>
        Public Sub Init(ByVal poContract As Contract)
            If Not poContract Is Nothing Then
                RemoveHandler poContract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
                RemoveHandler poContract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
            End If
            If Not poContract Is Nothing Then
                moContract = poContract
                AddHandler poContract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
                AddHandler poContract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded

                If poContract.TradeSeries.IsAuto Then
                    poContract.SubscribeSkew()
                End If
            End If

            ' With no contract or no underlying, no market list or subscription is set up, so the
            ' completion steps below never subscribe anything.
            moUnderlyingContract = If(poContract Is Nothing, Nothing, poContract.Underlying)
            If Not moUnderlyingContract Is Nothing Then
                moUnderlyingFuturesList = moUnderlyingContract.OutrightMarkets
                moMarketListSubscription = New MarketListSubscription()

                ' A list that is already complete is subscribed at once; otherwise the
                ' MarketListComplete handler does it when the list finishes.
                If moUnderlyingFuturesList.Complete Then
                    UnderlyingFuturesListComplete()
                End If
            End If
        End Sub

        ''' <summary>
        ''' This only ever sets subscribe to True and never resets it to False, so a False passed in
        ''' stays False for non-automatic series.
        ''' </summary>
        Private Sub ContractSkewSubscriptionNeeded(ByVal contract As Contract, ByRef subscribe As Boolean)
            If contract.TradeSeries.IsAuto Then
                subscribe = True
            End If
        End Sub

        Private Sub ContractSeriesChangedHandler(ByVal contract As Contract, ByVal e As ContractSeriesChangedEventArgs)
            ' Skew is subscribed only when the new series is automatic and this is the first use
            ' of the profile.
            If e.NewSeries.IsAuto AndAlso e.ProfileUse = ProfileUseType.First Then
                contract.SubscribeSkew()
            End If
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            Try
                ' The flag is set first, so later calls do nothing even if the cleanup below
                ' throws partway.
                If Not mbIsDisposed Then
                    mbIsDisposed = True

                    If Not moContract Is Nothing Then
                        RemoveHandler moContract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
                        RemoveHandler moContract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
                        moContract = Nothing
                    End If

                    If Not moMarketListSubscription Is Nothing Then
                        ' The subscription is unsubscribed before it is disposed, then cleared so
                        ' the completion path skips it.
                        moMarketListSubscription.UnSubscribe()
                        moMarketListSubscription.Dispose()
                        moMarketListSubscription = Nothing
                    End If
                End If
            Catch ex As Exception
                ' Errors are traced and not rethrown, so Dispose never throws to its caller.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Markets are keyed by MarketID. A duplicate ID makes Add throw, and the catch returns
        ''' only the markets added before it.
        ''' </summary>
        Private Function GetUnderlyingFuturesMarkets() As Dictionary(Of String, Market)
            Dim oFuturesMarkets As New Dictionary(Of String, Market)

            Try
                For Each member As Market In moUnderlyingFuturesList
                    If Not member Is Nothing Then
                        oFuturesMarkets.Add(member.MarketID, member)
                    End If
                Next
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return oFuturesMarkets
        End Function

        Private Sub moUnderlyingFuturesList_MarketListComplete(ByVal poMarketList As MarketList) Handles moUnderlyingFuturesList.MarketListComplete
            UnderlyingFuturesListComplete()
        End Sub

        Private Sub UnderlyingFuturesListComplete()
            Try
                ' After Dispose, or when Init found no underlying, the subscription is Nothing and
                ' nothing is subscribed.
                If Not moMarketListSubscription Is Nothing Then
                    moMarketListSubscription.SetRange(GetUnderlyingFuturesMarkets())
                    moMarketListSubscription.Subscribe(DepthBuffer.Market, DepthLevels.All)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing for a null trade or when building or initialising the item throws;
        ''' otherwise the item comes from the trade's market.
        ''' </summary>
        Friend Function CreateStrategy(ByVal poTrade As MarketHistoryTrade) As StrategySnapshotItem
            Dim loRetval As StrategySnapshotItem = Nothing

            Try
                If Not poTrade Is Nothing Then
                    loRetval = StrategySnapshotItem.FromMarket(poTrade.Market)
                    loRetval.Init(Nothing, True)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return loRetval
        End Function

        Private Sub StrategyItem_Loaded(ByVal sender As Object, ByVal e As System.EventArgs)
        End Sub


    End Class
End Namespace
