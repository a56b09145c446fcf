''' <summary>
''' Provides a way to access reference market for trading or data.
''' </summary>
Public Class ReferenceMarket
    Private WithEvents moActual As Market
    Private WithEvents moReference As Market
    Public ReadOnly Ratio As Decimal

    Public Event MarketCheckSubscription(poMarket As ReferenceMarket, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
    Public Event MarketDepthUpdate(poMarket As ReferenceMarket, poDepth As MarketDepth)
    Public Event MarketDepthTrade(poMarket As ReferenceMarket, poTrade As MarketTrade)
    Public Event MarketSettlement(poMarket As ReferenceMarket, poSettlement As MarketSettlement)
    Public Event MarketPriceChange(poMarket As ReferenceMarket)

    '--------------------------------------------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' The <see cref="Market"/> specified for this <see cref="ReferenceMarket"/>.
    ''' </summary>
    ''' <remarks>
    ''' <p>This is a more concrete market rather than the reference market.</p>
    ''' <p>When the concrete market has its <see cref="MarketDepth.Mode"/> set to active, the concrete price levels will be used. 
    ''' If the concrete market is not fully trading, the reference price levels will be used instead based on <see cref="Settings.ReferencePrice"/>.</p>
    ''' </remarks>
    Public ReadOnly Property Actual() As Market
        Get
            Return moActual
        End Get
    End Property

    ''' <summary>
    ''' The reference <see cref="Market"/> used for this <see cref="ReferenceMarket"/>.
    ''' </summary>
    ''' <remarks>
    ''' <p>The reference market will be used when the actual market is not fully trading based on <see cref="Settings.ReferencePrice"/>.</p>
    ''' <p>The reference levels, settlement and trades are used for the reference market when trading on the actual market.</p>
    ''' </remarks>
    Public ReadOnly Property Reference() As Market
        Get
            Return moReference
        End Get
    End Property

#Region " Public Methods "

    ''' <summary>
    ''' Retrieves the latest market trade from either <see cref="Reference"/> or <see cref="Actual"/> market.
    ''' </summary>
    ''' <returns>
    ''' <p>The <see cref="MarketTrade"/> depending on the use of <see cref="Reference"/> or <see cref="Actual"/> market.</p>
    ''' <p>When using the <see cref="Actual"/> market for trades will use trades from the actual market.</p>
    ''' </returns>
    Public Function GetTrade() As MarketTrade
        If UseReference() Then
            Return Reference.GetTrade()
        End If
        Return Actual.GetTrade()
    End Function

    ''' <summary>
    ''' Retrieves the market depth from either <see cref="Reference"/> or <see cref="Actual"/> market.
    ''' </summary>
    ''' <returns>
    ''' <p>The reference <see cref="MarketDepth"/> depending on the use of <see cref="Reference"/> or <see cref="Actual"/> market.</p>
    ''' <p>When using the <see cref="Actual"/> market for depth will code using or altering depth for use with the actual market.</p>
    ''' </returns>
    Public Function GetDepth() As MarketDepth
        If UseReference() Then
            Return Reference.GetDepth()
        End If
        Return Actual.GetDepth()
    End Function

    ''' <summary>
    ''' Retrieves the latest market settlement from the <see cref="Actual"/> market.
    ''' </summary>
    ''' <returns>The <see cref="MarketSettlement"/> containing the last price and the settlement date.</returns>
    ''' <remarks>Only uses the actual market.</remarks>
    Public Function GetSettlement() As MarketSettlement
        ' Settlement is never taken from the reference, even while depth and trades are.
        Return Actual.GetSettlement()
    End Function

#End Region


    Friend Sub New(poMarket As Market)
        moActual = poMarket
        ' Reference defaults to Actual. Code throughout this class tests "Actual Is Reference"
        ' to mean that no separate reference market was found. In that case Ratio keeps its
        ' default of 0.
        moReference = Actual

        ' Only standard outright markets look for a reference. Strategies and other contract
        ' types always use themselves.
        If Actual.ContractType = ContractType.Standard AndAlso Actual.StrategyType = StrategyType.None Then
            Dim loStrike = Actual.Contract.Details.Strike
            If Not String.IsNullOrWhiteSpace(loStrike.ReferenceExchangeID) Then
                Dim loReference = Actual.Host.MarketData.GetContract(loStrike.ReferenceExchangeID, loStrike.ReferenceContractID)
                If loReference IsNot Nothing Then
                    ' First do a direct search
                    For Each loMarket In loReference.OutrightMarkets
                        If loMarket.ExpiryDate = Actual.ExpiryDate AndAlso loMarket.Details = Actual.Details Then
                            moReference = loMarket
                            Ratio = CDec(loStrike.ReferenceRatio)
                            Trace.WriteLine($"ReferenceMarket::New [{Actual.MarketID}] Using reference market [{moReference.MarketID}], Ratio: {Ratio}", "T4APIPlus")
                            Exit For
                        End If
                    Next
                    ' If not found do a contract search
                    If Actual Is moReference Then
                        For Each loMarket In poMarket.Host.MarketData.Markets
                            If loMarket.Contract Is loReference AndAlso
                                    loMarket.StrategyType = StrategyType.None AndAlso
                                    loMarket.ExpiryDate = Actual.ExpiryDate AndAlso loMarket.Details = Actual.Details Then
                                moReference = loMarket
                                Ratio = CDec(loStrike.ReferenceRatio)
                                Trace.WriteLine($"ReferenceMarket::New [{Actual.MarketID}] Using reference market [{moReference.MarketID}], Ratio: {Ratio}", "T4APIPlus")
                                Exit For
                            End If
                        Next
                    End If
                    ' Still unresolved after both searches, so the market keeps using itself
                    ' and a warning is traced.
                    If Actual Is moReference Then
                        Trace.WriteLine($"ReferenceMarket::New [{Actual.MarketID}] Reference market [{loStrike.ReferenceExchangeID}\{loStrike.ReferenceContractID}\{Actual.ExpiryDate}\{Actual.Details}] not found", TraceLevel.Warning.ToString())
                    End If
                Else
                    Trace.WriteLine($"ReferenceMarket::New [{Actual.MarketID}] Reference Contract [{loStrike.ReferenceExchangeID}\{loStrike.ReferenceContractID}] not found", TraceLevel.Warning.ToString())
                End If
            End If
        End If

    End Sub

    Public Sub DepthSubscribe(penBuffer As DepthBuffer, Optional penLevels As DepthLevels = DepthLevels.Top)
        ' When there is no separate reference, the single market is subscribed only once.
        ' Otherwise both are subscribed so that either one can supply data when UseReference
        ' changes.
        If Actual Is Reference Then
            Actual.DepthSubscribe(penBuffer, penLevels)
        Else
            Actual.DepthSubscribe(penBuffer, penLevels)
            Reference.DepthSubscribe(penBuffer, penLevels)
        End If
    End Sub

    ''' <summary>
    ''' Decides, at the time of each call, which market supplies depth, trades and price
    ''' changes. When there is no separate reference, the answer is always False. With Disabled,
    ''' the reference is used only when the actual market is in none of the listed modes. With
    ''' Always, the reference is always used. Any other setting uses the actual market.
    ''' </summary>
    Private Function UseReference() As Boolean
        If Actual IsNot Reference Then
            Select Case Actual.Host.Settings.ReferencePrice
                Case UseReferencePrice.Disabled
                    Select Case Actual.GetDepth.Mode
                        Case MarketMode.Normal,
                             MarketMode.PreOpen,
                             MarketMode.NoCancel,
                             MarketMode.Expiry
                            Return False
                    End Select
                    Return True
                Case UseReferencePrice.Always
                    Return True
            End Select
        End If
        Return False
    End Function

    Private Sub moReference_MarketCheckSubscription(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moReference.MarketCheckSubscription
        ' When Actual and Reference are the same object, both handlers receive this event.
        ' Forwarding it only from the Actual handler avoids raising it twice.
        If Actual IsNot Reference Then
            RaiseEvent MarketCheckSubscription(Me, penDepthBuffer, penDepthLevels)
        End If
    End Sub

    Private Sub moReference_MarketDepthTrade(poMarket As Market, poTrade As MarketTrade) Handles moReference.MarketDepthTrade
        ' Each source forwards only while it is the one in use, so subscribers see a single
        ' stream. Because the check runs on every event, the stream switches without
        ' resubscribing. When both fields hold the same market, UseReference is False, so only
        ' the Actual handler forwards.
        If UseReference() Then
            RaiseEvent MarketDepthTrade(Me, poTrade)
        End If
    End Sub

    Private Sub moReference_MarketDepthUpdate(poMarket As Market, poDepth As MarketDepth) Handles moReference.MarketDepthUpdate
        If UseReference() Then
            RaiseEvent MarketDepthUpdate(Me, poDepth)
        End If
    End Sub

    Private Sub moReference_MarketPriceChange(poMarket As Market) Handles moReference.MarketPriceChange
        If UseReference() Then
            RaiseEvent MarketPriceChange(Me)
        End If
    End Sub

    Private Sub moActual_MarketCheckSubscription(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moActual.MarketCheckSubscription
        RaiseEvent MarketCheckSubscription(Me, penDepthBuffer, penDepthLevels)
    End Sub

    Private Sub moActual_MarketDepthTrade(poMarket As Market, poTrade As MarketTrade) Handles moActual.MarketDepthTrade
        ' This is the mirror of the reference handler, so exactly one of the two forwards each
        ' trade.
        If Not UseReference() Then
            RaiseEvent MarketDepthTrade(Me, poTrade)
        End If
    End Sub

    Private Sub moActual_MarketDepthUpdate(poMarket As Market, poDepth As MarketDepth) Handles moActual.MarketDepthUpdate
        If Not UseReference() Then
            RaiseEvent MarketDepthUpdate(Me, poDepth)
        End If
    End Sub

    Private Sub moActual_MarketPriceChange(poMarket As Market) Handles moActual.MarketPriceChange
        If Not UseReference() Then
            RaiseEvent MarketPriceChange(Me)
        End If
    End Sub

    ''' <summary>
    ''' Settlement comes only from the actual market, matching GetSettlement. No settlement
    ''' handler exists for the reference market.
    ''' </summary>
    Private Sub moActual_MarketSettlement(poMarket As Market, poSettlement As MarketSettlement) Handles moActual.MarketSettlement
        RaiseEvent MarketSettlement(Me, poSettlement)
    End Sub

End Class
