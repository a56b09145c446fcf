' Wraps one market-depth message for a market as a read-only snapshot. Each constructor either
' starts from an empty or received MsgMarketDepthD, or copies the message of an earlier
' MarketDepth and overlays depth lines, mode or time taken from a quote, an RFQ, a snapshot or a
' trade-expiry item. Within this class the message is only changed inside constructors, so the bid
' and offer lists and the best prices are built lazily on first read and then cached in fields.
' The best-price properties build on those lists and combine the real and implied sides. They then
' pick what to display from the market's support for matching-implied orders and the host's
' display setting. Age feeds a tiered trace of delayed depth.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic

Imports DALLEDEX
Imports DALLEDEX.Messages

Public Class MarketDepth

    ' Variables
    Private ReadOnly moHost As Host

    Private ReadOnly moMarket As Market
    ''' <summary>
    ''' Lazily built wrappers over the message's depth lists; each stays Nothing until its property
    ''' is first read, then is reused for the life of this instance.
    ''' </summary>
    Private moBids As MarketDepthList
    Private moOffers As MarketDepthList
    Private moImpliedBids As MarketDepthList
    Private moImpliedOffers As MarketDepthList
    ''' <summary>
    ''' The underlying message; it is only modified by the SetDepth, SetMode and Time assignments
    ''' inside the constructors.
    ''' </summary>
    Private ReadOnly moDepth As MsgMarketDepthD
    ''' <summary>
    ''' True only for the placeholder constructor, so Age reports 0 rather than the age of a message
    ''' that was never received.
    ''' </summary>
    Private ReadOnly mbEmptyDepth As Boolean

    ''' <summary>
    ''' Cached results of the Best properties; an empty PriceVolume is cached when a side has no
    ''' lines, so the list is not checked again.
    ''' </summary>
    Private moBestBid As PriceVolume
    Private moBestOffer As PriceVolume
    Private moBestImpliedBid As PriceVolume
    Private moBestImpliedOffer As PriceVolume

    ''' <summary>
    ''' Thresholds in milliseconds for TraceDepthAge, tested from the largest down; each is a strict
    ''' lower bound.
    ''' </summary>
    Const DEPTH_DELAY_ERROR As Decimal = 2000
    Const DEPTH_DELAY_WARN As Decimal = 1000
    Const DEPTH_DELAY_INFO As Decimal = 500

    ' Constructor
    Friend Sub New(ByVal poHost As Host, ByVal poMarket As Market)
        moHost = poHost
        moMarket = poMarket
        moDepth = New MsgMarketDepthD()
        mbEmptyDepth = True
        ' The new message gets only the market ID; every other field keeps the value the
        ' parameterless MsgMarketDepthD constructor gives it.
        moDepth.MarketID = poMarket.MarketID
    End Sub

    Friend Sub New(ByVal poHost As Host, ByVal poMarket As Market, ByVal poMessage As MsgMarketDepthD)
        moHost = poHost
        moMarket = poMarket
        ' The received message is kept as passed, not copied.
        moDepth = poMessage
        mbEmptyDepth = False
    End Sub

    ''' <summary>
    ''' Builds depth from a single quote: the earlier depth's message is copied, and at most one
    ''' real and one implied line per side is set from the quote.
    ''' </summary>
    Friend Sub New(ByVal poMarketDepth As MarketDepth, ByVal poItem As MsgContractQuoteD.Quote, penMode As MarketMode)
        moHost = poMarketDepth.moHost
        moMarket = poMarketDepth.moMarket
        moDepth = New MsgMarketDepthD(poMarketDepth.moDepth, 0, False)
        mbEmptyDepth = False

        Dim loDepth As New MsgMarketDepthD.DepthData

        ' When both total and real volume are positive, the real part goes to Bids. If the prices
        ' match, the implied line holds only the remainder; e.g. BidVolume 10 and BidRealVolume 4,
        ' both at 100, give Bids (100, 4) and ImpliedBids (100, 6). If the prices differ, the
        ' implied line keeps the full BidVolume at BidPrice. A BidVolume of zero or less adds no
        ' bid line at all.
        If (poItem.BidVolume > 0) AndAlso (poItem.BidRealVolume > 0) Then

            If poItem.BidPrice = poItem.BidRealPrice Then

                loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(poItem.BidRealPrice, poItem.BidRealVolume, 0))
                loDepth.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(poItem.BidPrice, poItem.BidVolume - poItem.BidRealVolume, 0))

            Else

                loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(poItem.BidRealPrice, poItem.BidRealVolume, 0))
                loDepth.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(poItem.BidPrice, poItem.BidVolume, 0))

            End If

        ElseIf (poItem.BidVolume > 0) Then

            ' Reached when BidVolume is positive and BidRealVolume is not; a zero real volume
            ' makes the whole quote implied, and any other real volume is written to Bids as it
            ' stands.
            If poItem.BidRealVolume = 0 Then

                loDepth.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(poItem.BidPrice, poItem.BidVolume, 0))

            Else

                loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(poItem.BidRealPrice, poItem.BidRealVolume, 0))

            End If

        End If

        ' Offers follow the same rules as the bids above, using the offer fields.
        If (poItem.OfferVolume > 0) AndAlso (poItem.OfferRealVolume > 0) Then

            If poItem.OfferPrice = poItem.OfferRealPrice Then

                loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferRealPrice, poItem.OfferRealVolume, 0))
                loDepth.ImpliedOffers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferPrice, poItem.OfferVolume - poItem.OfferRealVolume, 0))

            Else

                loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferRealPrice, poItem.OfferRealVolume, 0))
                loDepth.ImpliedOffers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferPrice, poItem.OfferVolume, 0))

            End If

        ElseIf (poItem.OfferVolume > 0) Then

            If poItem.OfferRealVolume = 0 Then

                loDepth.ImpliedOffers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferPrice, poItem.OfferVolume, 0))

            Else

                loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferRealPrice, poItem.OfferRealVolume, 0))

            End If

        End If

        ' Only the lines built above are passed to SetDepth, with an order count of 0 on each.
        moDepth.SetDepth(loDepth)

        moDepth.Time = poItem.Time

        ' The mode is rewritten only when it differs, and on a Copy of the current ModeData, so
        ' fields other than Mode keep their copied values.
        If Not (penMode = moDepth.GetMode.Mode) Then
            Dim loMode As MsgMarketDepthD.ModeData = moDepth.GetMode.Copy
            loMode.Mode = penMode
            moDepth.SetMode(loMode)
        End If

    End Sub

    ''' <summary>
    ''' An RFQ changes only the mode and time; the copied depth lines are kept. Unlike the quote
    ''' constructor, the mode is set even when it is unchanged.
    ''' </summary>
    Friend Sub New(ByVal poMarketDepth As MarketDepth, ByVal poMessage As MsgMarketRFQ, penMode As MarketMode)
        moHost = poMarketDepth.moHost
        moMarket = poMarketDepth.moMarket
        moDepth = New MsgMarketDepthD(poMarketDepth.moDepth)
        mbEmptyDepth = False

        Dim loMode As MsgMarketDepthD.ModeData = moDepth.GetMode.Copy
        loMode.Mode = penMode
        moDepth.SetMode(loMode)
        moDepth.Time = poMessage.Time
    End Sub

    ''' <summary>
    ''' Applies a contract snapshot to a copy of the earlier depth. Depth and mode are replaced only
    ''' when the message's Include flags list them, so any part it leaves out keeps the earlier
    ''' values; Time is always taken from the item.
    ''' </summary>
    Friend Sub New(ByVal poMarketDepth As MarketDepth, ByVal poMessage As MsgContractSnapshotResponseD, ByVal poItem As MsgContractSnapshotResponseD.Market)
        moHost = poMarketDepth.moHost
        moMarket = poMarketDepth.moMarket
        moDepth = New MsgMarketDepthD(poMarketDepth.moDepth)
        mbEmptyDepth = False

        If poMessage.Include.HasFlag(SnapshotInclude.BidOffer) Then

            Dim loDepth As New MsgMarketDepthD.DepthData

            ' Same real/implied split as the quote constructor, using the snapshot item's best bid
            ' and offer fields.
            If (poItem.BestBidVolume > 0) AndAlso (poItem.BidRealVolume > 0) Then

                If poItem.BestBidPrice = poItem.BidRealPrice Then

                    loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(poItem.BidRealPrice, poItem.BidRealVolume, 0))
                    loDepth.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(poItem.BestBidPrice, poItem.BestBidVolume - poItem.BidRealVolume, 0))

                Else

                    loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(poItem.BidRealPrice, poItem.BidRealVolume, 0))
                    loDepth.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(poItem.BestBidPrice, poItem.BestBidVolume, 0))

                End If

            ElseIf (poItem.BestBidVolume > 0) Then

                If poItem.BidRealVolume = 0 Then

                    loDepth.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(poItem.BestBidPrice, poItem.BestBidVolume, 0))

                Else

                    loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(poItem.BidRealPrice, poItem.BidRealVolume, 0))

                End If

            End If

            If (poItem.BestOfferVolume > 0) AndAlso (poItem.OfferRealVolume > 0) Then

                If poItem.BestOfferPrice = poItem.OfferRealPrice Then

                    loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferRealPrice, poItem.OfferRealVolume, 0))
                    loDepth.ImpliedOffers.Add(New MsgMarketDepthD.DepthLine(poItem.BestOfferPrice, poItem.BestOfferVolume - poItem.OfferRealVolume, 0))

                Else

                    loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferRealPrice, poItem.OfferRealVolume, 0))
                    loDepth.ImpliedOffers.Add(New MsgMarketDepthD.DepthLine(poItem.BestOfferPrice, poItem.BestOfferVolume, 0))

                End If

            ElseIf (poItem.BestOfferVolume > 0) Then

                If poItem.OfferRealVolume = 0 Then

                    loDepth.ImpliedOffers.Add(New MsgMarketDepthD.DepthLine(poItem.BestOfferPrice, poItem.BestOfferVolume, 0))

                Else

                    loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(poItem.OfferRealPrice, poItem.OfferRealVolume, 0))

                End If

            End If

            moDepth.SetDepth(loDepth)

        End If

        If poMessage.Include.HasFlag(SnapshotInclude.Mode) Then

            ' Here a new ModeData replaces both Mode and Flags, instead of editing a copy.
            Dim loMode As New MsgMarketDepthD.ModeData
            loMode.Mode = poItem.Mode
            loMode.Flags = poItem.Flags
            moDepth.SetMode(loMode)

        End If

        moDepth.Time = poItem.Time

    End Sub

    ''' <summary>
    ''' A trade-expiry item sets mode, flags and time; the depth lines stay as copied.
    ''' </summary>
    Friend Sub New(ByVal poMarketDepth As MarketDepth, ByVal poItem As MsgContractTradeD2.ExpiryMode)
        moHost = poMarketDepth.moHost
        moMarket = poMarketDepth.moMarket
        moDepth = New MsgMarketDepthD(poMarketDepth.moDepth)
        mbEmptyDepth = False

        Dim loMode As New MsgMarketDepthD.ModeData
        loMode.Mode = poItem.Mode
        loMode.Flags = poItem.Flags
        moDepth.SetMode(loMode)

        moDepth.Time = poItem.Time
    End Sub

    ' Properties
    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Age() As Decimal
        Get
            ' A placeholder depth reports age 0, so TraceDepthAge never logs it.
            If mbEmptyDepth Then Return 0

            Return moDepth.TagAge

        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Time() As DateTime
        Get
            Return moDepth.Time
        End Get
    End Property

    Friend ReadOnly Property MsgMarketDepth() As Message
        Get
            Return moDepth
        End Get
    End Property

    ' Depth
    Public ReadOnly Property Mode() As MarketMode
        Get
            Dim loMode As MsgMarketDepthD.ModeData = moDepth.GetMode

            ' A market with no mode whose exchange delist date lies before the host's remote time
            ' is reported as Delisted; any other mode is returned unchanged.
            If (loMode.Mode = MarketMode.None) AndAlso (moMarket.ExchangeDelistDate < moHost.RemoteTime) Then
                Return MarketMode.Delisted
            End If

            Return loMode.Mode
        End Get
    End Property

    Public ReadOnly Property Flags() As MarketFlags2
        Get
            Return moDepth.GetMode.Flags
        End Get
    End Property

    Public ReadOnly Property MarketIdent() As Int32
        Get
            Return moDepth.MarketIdent
        End Get
    End Property

    Public ReadOnly Property Bids() As MarketDepthList
        Get
            ' Real lists are created with the implied flag False and implied lists with True; that
            ' flag is passed on to every PriceVolume the list returns.
            If (moBids Is Nothing) Then moBids = New MarketDepthList(Me.Market, moDepth.GetDepth.Bids, False)
            Return moBids
        End Get
    End Property

    Public ReadOnly Property Offers() As MarketDepthList
        Get
            If (moOffers Is Nothing) Then moOffers = New MarketDepthList(Me.Market, moDepth.GetDepth.Offers, False)
            Return moOffers
        End Get
    End Property

    Public ReadOnly Property ImpliedBids() As MarketDepthList
        Get
            If (moImpliedBids Is Nothing) Then moImpliedBids = New MarketDepthList(Me.Market, moDepth.GetDepth.ImpliedBids, True)
            Return moImpliedBids
        End Get
    End Property

    Public ReadOnly Property ImpliedOffers() As MarketDepthList
        Get
            If (moImpliedOffers Is Nothing) Then moImpliedOffers = New MarketDepthList(Me.Market, moDepth.GetDepth.ImpliedOffers, True)
            Return moImpliedOffers
        End Get
    End Property

    Public ReadOnly Property BestBid() As PriceVolume
        Get
            If (moBestBid Is Nothing) Then
                ' Index 0 of the list is taken as the best level; with no lines, an empty
                ' PriceVolume is returned and cached.
                If (Me.Bids.Count > 0) Then
                    moBestBid = Me.Bids.GetByIndex(0)
                Else
                    moBestBid = New PriceVolume
                End If
            End If
            Return moBestBid
        End Get
    End Property

    Public ReadOnly Property BestOffer() As PriceVolume
        Get
            If (moBestOffer Is Nothing) Then
                If (Me.Offers.Count > 0) Then
                    moBestOffer = Me.Offers.GetByIndex(0)
                Else
                    moBestOffer = New PriceVolume
                End If
            End If
            Return moBestOffer
        End Get
    End Property

    Public ReadOnly Property BestImpliedBid() As PriceVolume
        Get
            If (moBestImpliedBid Is Nothing) Then
                If (Me.ImpliedBids.Count > 0) Then
                    moBestImpliedBid = Me.ImpliedBids.GetByIndex(0)
                Else
                    moBestImpliedBid = New PriceVolume
                End If
            End If
            Return moBestImpliedBid
        End Get
    End Property

    Public ReadOnly Property BestImpliedOffer() As PriceVolume
        Get
            If (moBestImpliedOffer Is Nothing) Then
                If (Me.ImpliedOffers.Count > 0) Then
                    moBestImpliedOffer = Me.ImpliedOffers.GetByIndex(0)
                Else
                    moBestImpliedOffer = New PriceVolume
                End If
            End If
            Return moBestImpliedOffer
        End Get
    End Property

    Public ReadOnly Property BestBidWithImplied() As PriceVolume
        Get
            ' With no implied bid the real best bid is returned, and with no real bid the implied
            ' one; prices are compared only when both exist.
            If (Me.BestImpliedBid.IsEmpty) Then

                Return Me.BestBid

            Else

                If (Me.BestBid.IsEmpty) Then

                    Return Me.BestImpliedBid

                Else

                    ' Missing prices compare as the default value. For bids the higher price wins:
                    ' real 101 against implied 100 returns the real bid.
                    Dim lnCompare As Integer = Me.BestBid.Price.GetValueOrDefault.CompareTo(Me.BestImpliedBid.Price.GetValueOrDefault)

                    If (lnCompare > 0) Then

                        Return Me.BestBid

                    ElseIf (lnCompare < 0) Then

                        Return Me.BestImpliedBid

                    Else

                        ' We should use "BestBid" Price for continuous lines and "BestImplied" for iceberg lines
                        If Me.BestImpliedBid.Volume <> 0 Then
                            ' Equal prices merge into one level flagged as implied; e.g. real 100
                            ' x 5 with 2 orders and implied 100 x 3 with 1 order give 100 x 8 with
                            ' 3 orders. A negative implied volume passes the test above, but
                            ' Math.Max adds 0 for it.
                            Return New PriceVolume(Me.Market, Me.BestImpliedBid.Price, Me.BestBid.Volume + Math.Max(Me.BestImpliedBid.Volume, 0), Me.BestBid.NumOfOrders + Me.BestImpliedBid.NumOfOrders, True)
                        Else
                            ' A zero implied volume keeps only the real volume and order count,
                            ' flagged as not implied.
                            Return New PriceVolume(Me.Market, Me.BestImpliedBid.Price, Me.BestBid.Volume, Me.BestBid.NumOfOrders, False)
                        End If

                    End If

                End If

            End If
        End Get
    End Property

    Public ReadOnly Property BestOfferWithImplied() As PriceVolume
        Get
            If (Me.BestImpliedOffer.IsEmpty) Then

                Return Me.BestOffer

            Else

                If (Me.BestOffer.IsEmpty) Then

                    Return Me.BestImpliedOffer

                Else

                    ' For offers the lower price wins: real 99 against implied 100 returns the
                    ' real offer, and equal prices fall through to the merge below.
                    Dim lnCompare As Integer = Me.BestOffer.Price.GetValueOrDefault.CompareTo(Me.BestImpliedOffer.Price.GetValueOrDefault)

                    If (lnCompare < 0) Then

                        Return Me.BestOffer

                    ElseIf (lnCompare > 0) Then

                        Return Me.BestImpliedOffer

                    Else

                        ' We should use "Best" Price for continuous lines and "BestImplied" for iceberg lines
                        If Me.BestImpliedOffer.Volume > 0 Then
                            ' Merged only when the implied volume is positive; a zero or negative
                            ' implied volume goes to the real-only line below.
                            Return New PriceVolume(Me.Market, Me.BestImpliedOffer.Price, Me.BestOffer.Volume + Math.Max(Me.BestImpliedOffer.Volume, 0), Me.BestOffer.NumOfOrders + Me.BestImpliedOffer.NumOfOrders, True)
                        Else
                            Return New PriceVolume(Me.Market, Me.BestImpliedOffer.Price, Me.BestOffer.Volume, Me.BestOffer.NumOfOrders, False)
                        End If

                    End If

                End If

            End If
        End Get
    End Property

    Public ReadOnly Property BestBidWithMatchingImplied() As PriceVolume
        Get

            ' The implied side is considered only for markets that support matching-implied
            ' orders; every other market gets the real best bid.
            If moMarket.IsOrderTypeSupported(OrderType.MatchingImplied) Then Return Me.BestBidWithImplied

            Return Me.BestBid
        End Get
    End Property

    Public ReadOnly Property BestOfferWithMatchingImplied() As PriceVolume
        Get

            If moMarket.IsOrderTypeSupported(OrderType.MatchingImplied) Then Return Me.BestOfferWithImplied

            Return Me.BestOffer
        End Get
    End Property

    Public ReadOnly Property ChangeBuffer() As DepthBuffer
        Get
            ' Passed straight from the message; this class does not compute it.
            Return moDepth.ChangeBuffer
        End Get
    End Property

    Public ReadOnly Property ChangeLevel() As DepthLevels
        Get
            Return moDepth.ChangeLevel
        End Get
    End Property

    Public ReadOnly Property IndicativeOpenPrice() As Price?
        Get
            Return moDepth.GetIndicativeOpen.Price
        End Get
    End Property

    Public ReadOnly Property IndicativeOpenVolume() As Int32
        Get

            ' Reads Mode, so a market reported as Delisted also gives 0.
            If (Me.Mode = MarketMode.Auction) Then Return moDepth.GetIndicativeOpen.Volume

            Return 0 ' Indicative open volume only exist in auction mode
        End Get
    End Property

    Public ReadOnly Property IndicativeOpenTime() As DateTime
        Get
            Return moDepth.GetIndicativeOpen.Time
        End Get
    End Property

    Public ReadOnly Property MarketModeColor() As System.Drawing.Color
        Get
            Return Draw.GetMarketModeColor(Me.Mode)
        End Get
    End Property

    Public ReadOnly Property MarketModeImageResource() As PngResource
        Get
            Return Draw.GetMarketModeImageResource(Me.Mode)
        End Get
    End Property

    Public ReadOnly Property DisplayBestBidString() As String
        Get
            Return Price.ToDisplay(Me.Market, Me.DisplayBestBid.Price)
        End Get
    End Property

    Public ReadOnly Property DisplayBestBid() As PriceVolume
        Get

            ' Implied prices are shown when the market supports matching-implied orders and the
            ' setting is not DisplayNone, or whenever the setting is DisplayImplied, even for
            ' markets without that support. E.g. an unsupported market with DisplayImplied returns
            ' BestBidWithImplied, while a supported market with DisplayNone returns BestBid.
            If Not (Not moMarket.IsOrderTypeSupported(OrderType.MatchingImplied) OrElse moHost.Settings.ImpliedPriceDisplay = ImpliedPriceType.DisplayNone) OrElse moHost.Settings.ImpliedPriceDisplay = ImpliedPriceType.DisplayImplied Then Return Me.BestBidWithImplied

            Return Me.BestBid
        End Get
    End Property

    Public ReadOnly Property DisplayBestOfferString() As String
        Get
            Return Price.ToDisplay(Me.Market, Me.DisplayBestOffer.Price)
        End Get
    End Property

    Public ReadOnly Property DisplayBestOffer() As PriceVolume
        Get

            ' Same decision as DisplayBestBid, applied to the offer side.
            If Not (Not moMarket.IsOrderTypeSupported(OrderType.MatchingImplied) OrElse moHost.Settings.ImpliedPriceDisplay = ImpliedPriceType.DisplayNone) OrElse moHost.Settings.ImpliedPriceDisplay = ImpliedPriceType.DisplayImplied Then Return Me.BestOfferWithImplied

            Return Me.BestOffer
        End Get
    End Property

    Public Sub TraceDepthAge(ByVal psSource As String)
        ' Age is read once, so every test uses the same value. E.g. 1500 logs a warning, 600 an
        ' info trace and exactly 2000 a warning; 500 or below logs nothing.
        Dim lnAge As Decimal = Me.Age
        If lnAge > DEPTH_DELAY_ERROR Then
            Tracing.ErrorTrace("MarketDepth.TraceDepthAge(), [{0}], Market: {1}, Delayed: {2:0.0}ms", psSource, moMarket, lnAge)
        ElseIf lnAge > DEPTH_DELAY_WARN Then
            Tracing.WarnTrace("MarketDepth.TraceDepthAge(), [{0}], Market: {1}, Delayed: {2:0.0}ms", psSource, moMarket, lnAge)
        ElseIf lnAge > DEPTH_DELAY_INFO Then
            Tracing.InfoTrace("MarketDepth.TraceDepthAge(), [{0}], Market: {1}, Delayed: {2:0.0}ms", psSource, moMarket, lnAge)
        End If
    End Sub

End Class
