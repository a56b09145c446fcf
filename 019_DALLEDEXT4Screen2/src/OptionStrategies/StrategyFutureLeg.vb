' A futures leg of an option strategy that prices itself from the market's at-the-money cash
' value, not from an option model. Init stores the calculation timer, hooks timer ticks and two
' market events, requests level-1 depth, then calculates and raises Loaded. Timer ticks
' recalculate only when the at-the-money cash differs from the value cached in mdblAtTheMoneyCash,
' while user static price changes always recalculate. Dispose calls Unsubscribe, which removes the
' handlers and drops the depth request.
Option Explicit On
Option Strict On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionSheet
Imports T4.Utils

Namespace OptionStrategies
Public Class StrategyFutureLeg
    Inherits StrategyLegBase

#Region "Member Variables"
    ''' <summary>
    ''' Guards Subscribe so repeated calls add no duplicate handlers; Unsubscribe clears it.
    ''' </summary>
    Private mbIsSubscribed As Boolean
    ''' <summary>
    ''' Last at-the-money cash seen by the timer tick, always fetched with the leading-and-current
    ''' scope rather than the leg's FuturesPriceScope.
    ''' </summary>
    Private mdblAtTheMoneyCash As Double?
    ''' <summary>
    ''' Set only when Init receives a timer; Unsubscribe needs it to remove the Tick handler.
    ''' </summary>
    Private moCalculationTimer As CalculationTimer
#End Region 'Member Variables


#Region "Properties"
    Public Overrides ReadOnly Property DescriptionFull As String
        Get
            If Me.Market IsNot Nothing Then
                ' Gives contract, short description, then delta after "d" and leg price after "@".
                Return String.Format("{0} {1} : d{2}@{3}",
                                     Market.Display.ContractID,
                                     Market.Display.ShortDescription(False),
                                     LegDelta,
                                     LegPrice)
            Else
                Return "(empty)"
            End If
        End Get
    End Property

    Public ReadOnly Property DescriptionShort As String
        Get
            If Me.Market Is Nothing Then
                Return "(empty)"
            End If
            Return String.Format("{0} {1}",
                                 Market.Display.ContractID,
                                 Market.Display.ShortDescription(False))
        End Get
    End Property

    Public Overrides ReadOnly Property FutureOptionType As OptionsMath.FutureOptionType
        Get
            Return OptionsMath.FutureOptionType.Futures
        End Get
    End Property

    Public Overrides ReadOnly Property IsFuture As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsOption As Boolean
        Get
            Return False
        End Get
    End Property
#End Region 'Properties


#Region "New"
    Public Sub New(market As Market,
                   buysell As BuySell,
                   ratio As Integer,
                   futurespricescope As FuturesPriceCalculationScopeType,
                   legprice As Price?,
                   legdelta As String)
        MyBase.New(market, buysell, ratio, futurespricescope, legprice, legdelta)

        Me.mbIsSubscribed = False
        Me.mdblAtTheMoneyCash = Nothing
        Me.moCalculationTimer = Nothing
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Subscribes to the calculation timer and market events and calculates the leg values.
    ''' </summary>
    Public Overrides Sub Init(timer As CalculationTimer)
        ' Stays False and Loaded is never raised when the leg has no market.
        Me.IsLoaded = False
        If Market IsNot Nothing Then
            If timer IsNot Nothing Then
                moCalculationTimer = timer
                Subscribe()
            End If
            ' Runs even without a timer, so a timer-less leg still gets one set of values.
            CalculateValues()
            Me.IsLoaded = True
            RaiseLoaded(Me, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub Subscribe()
        Try
            If Me.mbIsSubscribed = True Then Exit Sub
            If Market IsNot Nothing Then
                If moCalculationTimer IsNot Nothing Then
                    AddHandler moCalculationTimer.Tick, AddressOf moCalculationTimer_Tick
                End If
                AddHandler Market.MarketCheckSubscription, AddressOf moMarket_MarketCheckSubscription
                AddHandler Market.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
                ' Requests depth at the global buffer setting and level 1, so the market supplies
                ' prices for the at-the-money calculation.
                Market.DepthSubscribe(modMain.GlobalCore.Settings.GlobalSettings.DepthBuffer, DepthLevels.L1)
                Me.mbIsSubscribed = True
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub Unsubscribe()
        Try
            If moCalculationTimer IsNot Nothing Then
                RemoveHandler moCalculationTimer.Tick, AddressOf moCalculationTimer_Tick
            End If
            If Me.Market IsNot Nothing Then
                RemoveHandler Market.MarketCheckSubscription, AddressOf moMarket_MarketCheckSubscription
                RemoveHandler Market.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
                ' Releases this leg's depth request; other listeners can raise it again through
                ' MarketCheckSubscription.
                Market.DepthSubscribe(DepthBuffer.None, DepthLevels.L1)
            End If
            ' Cleared even without a market so a later Subscribe can hook events again.
            Me.mbIsSubscribed = False
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moCalculationTimer_Tick()
        Try
            If Not disposedValue Then
                Dim dblOldATMCash As Double? = mdblAtTheMoneyCash
                Dim atm As Double? = GetAtTheMoneyCash(Market, Market.Contract.UserData.ATMPriceMethod, FuturesPriceCalculationScopeType.PriceCalculationScope_LeadingAndCurrent)
                If atm.HasValue Then
                    If Not mdblAtTheMoneyCash.HasValue OrElse
                    Not atm.Value.Equals(mdblAtTheMoneyCash.Value) Then
                        mdblAtTheMoneyCash = atm
                    End If
                End If

                ' Nullable Equals treats two missing values as equal, so a tick recalculates when
                ' the value changes or goes missing, but not while it stays missing; the cache
                ' above only ever takes present values.
                If Not dblOldATMCash.Equals(atm) Then
                    CalculateValues()
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moMarket_MarketCheckSubscription(poMarket As Market,
                                                 ByRef penDepthBuffer As DepthBuffer,
                                                 ByRef penDepthLevels As DepthLevels)
        If Not disposedValue Then
            ' Merges this leg's needs (global depth buffer, level 1) into the depth request
            ' collected by reference, so the market keeps enough depth while the leg is live.
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(modMain.GlobalCore.Settings.GlobalSettings.DepthBuffer, penDepthBuffer)
            penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.L1, penDepthLevels)
        End If
    End Sub

    'There are times when the MarketCheckSubscription event the leg is subscribed to is never fired when a user Price Change or Quantity Change event is fired so MarketUserStaticPriceChange event is used instead. 
    Private Sub MarketUserStaticPriceChangeHandler(market As Market)
        If Not disposedValue Then
            CalculateValues()
        End If
    End Sub

    Public Overrides Sub CalculateValues()
        ' Stays False if the at-the-money cash is missing or the calculation throws.
        mblnHasCalculatedResults = False
        Try
            Dim dblWeighting As Double = 1.0#
            'Reset these values
            Me.TheoPrice = Nothing
            Me.Delta = Nothing
            Me.WeightedDelta = Nothing
            Me.PremiumPrice = Nothing

            Me.AtTheMoneyCash = GetAtTheMoneyCash(Me.Market, Me.Market.Contract.UserData.ATMPriceMethod, Me.FuturesPriceScope)
            dblWeighting = Me.Market.Contract.UserData.DeltaWeighting

            If Me.AtTheMoneyCash.HasValue Then
                Dim oTheoPrice As Price? = Nothing
                Dim dblLegDelta As Double
                Dim dblWeightedDelta As Double
                Dim oPremiumPrice As Price? = Nothing

                ' A LegDelta that doesn't parse leaves dblLegDelta at 0, giving delta 0 and, when
                ' a leg price exists, a premium of 0.
                Double.TryParse(Me.LegDelta, dblLegDelta)
                ' Example: leg delta "1" with weighting 0.5 gives a weighted delta of 0.5.
                dblWeightedDelta = dblLegDelta * dblWeighting

                oTheoPrice = Price.FromCash(Me.Market, CDec(Me.AtTheMoneyCash.Value))

                If Me.LegPrice.HasValue Then
                    Dim dblVal As Double = Convert.ToDouble(Me.LegPrice.Value.ToCash(Market))
                    ' Example: at-the-money cash 101.25, leg price cash 100.75 and delta 1 give a
                    ' premium of 0.5; delta -1 gives -0.5.
                    Dim dblPremiumCash As Double = (Me.AtTheMoneyCash.Value - dblVal) * dblLegDelta
                    oPremiumPrice = Price.FromCash(Me.Market, CDec(dblPremiumCash))
                End If

                Me.TheoPrice = oTheoPrice
                Me.Delta = dblLegDelta
                Me.WeightedDelta = dblWeightedDelta
                Me.PremiumPrice = oPremiumPrice
                mblnHasCalculatedResults = True
            Else
                ' Without an at-the-money value, results stay empty and the leg is marked as
                ' having no futures price.
                Me.LegDisqualifyingReason = DisqualifyingReason.NoFutures
            End If
            ' Raised on both branches, so listeners must check whether results were calculated.
            RaiseCalculationComplete(Me, System.EventArgs.Empty)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Overrides Sub CopyForSortingToCMEStandards(ByRef strategyleg As StrategyLegBase)
        Try
            ' The copy gets the same constructor arguments but is neither initialised nor
            ' subscribed, so it has no values until Init runs; on an exception the caller's
            ' reference is left as it was.
            strategyleg = New StrategyFutureLeg(Me.Market, Me.BuySell, Me.Ratio, Me.FuturesPriceScope, Me.LegPrice, Me.LegDelta)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Handlers are removed only when disposing, but disposedValue is set either way, and the
    ''' handlers check it to ignore events that arrive late.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' unsubscribe from ticks and messages
                Unsubscribe()
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region 'Public Methods

End Class
End Namespace
