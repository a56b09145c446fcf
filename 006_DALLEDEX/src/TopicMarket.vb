' Parses a subscription request array into a market topic and then turns later market events into
' cell values for it. Init checks the category, the exchange, contract and market ids, a field
' name and, optionally, a price format and a book level. It maps short aliases to canonical field
' names and records the depth levels and buffer kind the field needs. TryCreateTopic keeps an
' instance only when Init succeeds. Each TryGetTopicUpdate overload handles one kind of market
' event and answers only for the fields that event carries, so the Field and price format stored
' by Init decide which overload produces data.
Option Strict On
Option Explicit On

Friend Class TopicMarket
    Inherits Topic

    ''' <summary>
    ''' Key built by Init from the category, market id, field, price format and level; the exchange
    ''' and contract ids are not part of it.
    ''' </summary>
    Private mstrUniqueID As String
    ''' <summary>
    ''' These defaults stay in place until Init succeeds; on success they are replaced by values
    ''' derived from the field and level.
    ''' </summary>
    Private meDepthLevels As DepthLevels = DepthLevels.One
    Private meDepthBuffer As DepthBuffer = DepthBuffer.OneTick
    Private mstrExchangeID As String
    Private mstrContractID As String
    Private mstrMarketID As String
    ''' <summary>
    ''' Sixth request element, such as "Volume" or "Decimal"; it selects between returning a
    ''' quantity and formatting a price in the update overloads.
    ''' </summary>
    Private mstrPriceVolume As String
    ''' <summary>
    ''' Book index read from the seventh request element, kept between 0 and 9; it stays 0 when no
    ''' level is given.
    ''' </summary>
    Private miLevel As Integer

    ''' <summary>
    ''' Protected, so instances are created through TryCreateTopic, which discards any instance
    ''' whose Init fails.
    ''' </summary>
    Protected Sub New(topicid As Integer)
        MyBase.New(topicid)
    End Sub

    ''' <summary>
    ''' Returns True only when SetStrings accepts the array, element 0 is "Market", elements 1 to 3
    ''' are non-blank and the field (and, for most six-element fields, the price format) is
    ''' recognised; when it returns False, mstrUniqueID is the only field that has been assigned.
    ''' </summary>
    Protected Friend Overrides Function Init(ByVal strings As System.Array) As Boolean
        Dim bReturn As Boolean = False
        If SetStrings(strings) Then
            Dim strCatagory As String
            strCatagory = strings.GetValue(0).ToString
            If strCatagory = "Market" Then
                Dim dh As DepthBuffer = DepthBuffer.OneTick
                Dim strexchangeid As String = ""
                Dim strcontractid As String = ""
                Dim strmarketid As String = ""
                Dim strfield As String = ""
                Dim strpricevolume As String = ""
                Dim lngLevel As Integer = 0
                Dim bValid As Boolean = True

                ' The element count picks the request form: 5 is a field alone, 6 adds a price
                ' format, and 7 adds a book level; arrays shorter than 5 are rejected.
                Dim E As Integer = strings.Length

                If E >= 5 Then
                    strexchangeid = strings.GetValue(1).ToString
                    strcontractid = strings.GetValue(2).ToString
                    strmarketid = strings.GetValue(3).ToString
                    If String.IsNullOrWhiteSpace(strexchangeid) OrElse
                            String.IsNullOrWhiteSpace(strcontractid) OrElse
                            String.IsNullOrWhiteSpace(strmarketid) Then
                        bValid = False
                    End If
                    If bValid Then
                        ' The five-element form covers descriptive fields, mode and TTV, which
                        ' need no price format; price-based fields are rejected here and need at
                        ' least six elements.
                        If E = 5 Then
                            strfield = strings.GetValue(4).ToString
                            Select Case strfield
                                Case "TTV", "TotalTradedVolume"
                                    strfield = "TotalTradedVolume"
                                    dh = DepthBuffer.Cumulative
                                ' "Description" is stored as "MarketDescription", so both
                                ' spellings produce the same Field and the same unique ID.
                                Case "Description"
                                    dh = DepthBuffer.OneTick
                                    strfield = "MarketDescription"
                                Case "ExchangeDescription", "ContractDescription", "MarketDescription", "ShortDescription",
                                 "ExpiryYear", "ExpiryMonth",
                                "ExchangeID", "ContractID", "MarketID", "Currency"
                                    dh = DepthBuffer.OneTick
                                ' "Mode" is normalised to "MarketMode", the name the depth
                                ' overload tests when it returns the mode text.
                                Case "MarketMode", "Mode"
                                    dh = DepthBuffer.OneTick
                                    strfield = "MarketMode"
                                Case Else
                                    bValid = False
                            End Select
                        ElseIf E >= 6 Then
                            strfield = strings.GetValue(4).ToString
                            strpricevolume = strings.GetValue(5).ToString

                            ' Aliases such as "B", "BB" or "LT" are rewritten to their full names,
                            ' so the update overloads only have to compare canonical field names.
                            Select Case strfield
                                ' Last Trade
                                Case "TTV", "TotalTradedVolume"
                                    strfield = "TotalTradedVolume"
                                    dh = DepthBuffer.Cumulative
                                Case "LT", "LastTrade"
                                    strfield = "LastTrade"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                ' These names are kept as given; the Settlement/SettlementHeld and
                                ' High/Low overloads match them exactly.
                                Case "High", "Low", "Settlement", "SettlementHeld"
                                    dh = DepthBuffer.Cumulative

                                ' Current Prices
                                Case "B", "Bid"
                                    strfield = "Bid"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "O", "Offer"
                                    strfield = "Offer"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "BidDisplay"
                                    strfield = "BidDisplay"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "OfferDisplay"
                                    strfield = "OfferDisplay"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "BB", "BestBid"
                                    strfield = "BestBid"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "BO", "BestOffer"
                                    strfield = "BestOffer"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "BestBidDisplay"
                                    strfield = "BestBidDisplay"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)
                                Case "BestOfferDisplay"
                                    strfield = "BestOfferDisplay"
                                    dh = DepthBuffer.Cumulative
                                    bValid = ValidPriceVolume(strpricevolume)

                                Case Else
                                    bValid = False
                            End Select

                        End If
                        ' The level is read only when there are exactly seven elements, and it
                        ' must parse as an integer from 0 to 9: "3" gives level 3, while "10" or
                        ' "x" makes the whole request invalid.
                        If bValid AndAlso E = 7 Then
                            ' 0 = "Market"
                            ' 1 = "Exchange"
                            ' 2 = "Contract"
                            ' 3 = "Market"
                            ' 4 = "Bid"
                            ' 5 = "Price"
                            ' 6 = "Level"

                            ' add the level of bid/offer
                            Dim lngTemp As Integer = 0
                            If Integer.TryParse(strings.GetValue(6).ToString, lngTemp) Then
                                If lngTemp >= 0 AndAlso lngTemp <= 9 Then
                                    lngLevel = lngTemp
                                Else
                                    bValid = False
                                End If
                            Else
                                bValid = False
                            End If
                            ' we do not add the definded level. No functionality is included to move the level up and down
                        End If
                    End If
                Else
                    bValid = False
                End If

                ' Built before the validity check, so even a rejected request leaves a key; for
                ' {"Market","X","Y","Z","B","Volume","2"} the field has become "Bid" and the key
                ' is "Market.Z.Bid.Volume.2".
                mstrUniqueID = strCatagory & "." & strmarketid & "." & strfield & "." & strpricevolume & "." & lngLevel.ToString

                ' Instance fields are copied only on success, so a failed Init leaves the
                ' exchange, contract and market ids, the field and the level unset.
                If bValid Then
                    mstrExchangeID = strexchangeid
                    mstrContractID = strcontractid
                    mstrMarketID = strmarketid
                    mstrCatagory = strCatagory
                    mstrPriceVolume = strpricevolume
                    miLevel = lngLevel
                    mstrField = strfield
                    ' Example: Bid at level 2 is cumulative with a level above 0, so ten depth
                    ' levels are requested; Bid at level 0, or any OneTick field such as Currency,
                    ' needs only one.
                    If dh = DepthBuffer.Cumulative AndAlso lngLevel > 0 Then
                        ' for pricevolume fields the minimum depth level we need is lngLevel+1 becaue we are keeping a count of 0
                        ' for the numeric fields we just need the value of the field
                        meDepthLevels = DepthLevels.Ten
                    Else
                        meDepthLevels = DepthLevels.One
                    End If
                    meDepthBuffer = dh
                    bReturn = True
                End If
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Recognised price formats; "Volume" later selects the quantity path, and the other names are
    ''' passed unchanged to RTD.TryGetPrice.
    ''' </summary>
    Private Function ValidPriceVolume(value As String) As Boolean
        Select Case value
            Case "Decimal", "RealDecimal", "ClearingDecimal",
                "PriceFormatAndDecimal", "PriceFormatAndRealDecimal", "PriceFormatAndClearingDecimal",
                "Volume"
                Return True
        End Select
        Return False
    End Function

    Public Overrides ReadOnly Property UniqueID As String
        Get
            Return mstrUniqueID
        End Get
    End Property

    ''' <summary>
    ''' Ten only for a cumulative field with a level above 0, otherwise One, as set by Init.
    ''' </summary>
    Public Overloads ReadOnly Property DepthLevels() As DepthLevels
        Get
            Return meDepthLevels
        End Get
    End Property
    ''' <summary>
    ''' Cumulative for trade, high/low, settlement and book fields, OneTick for descriptive and mode
    ''' fields.
    ''' </summary>
    Public Overloads ReadOnly Property DepthBuffer As DepthBuffer
        Get
            Return meDepthBuffer
        End Get
    End Property

    ''' <summary>
    ''' the market's exchangeid
    ''' </summary>
    Public ReadOnly Property ExchangeID() As String
        Get
            Return mstrExchangeID
        End Get
    End Property
    ''' <summary>
    ''' the id of the market contract
    ''' </summary>
    Public ReadOnly Property ContractID() As String
        Get
            Return mstrContractID
        End Get
    End Property
    ''' <summary>
    ''' the id of the expiry month of the market
    ''' </summary>
    Public ReadOnly Property MarketID() As String
        Get
            Return mstrMarketID
        End Get
    End Property

    Public ReadOnly Property PriceVolume As String
        Get
            Return mstrPriceVolume
        End Get
    End Property

    Public ReadOnly Property Level() As Integer
        Get
            Return miLevel
        End Get
    End Property


    ''' <summary>
    ''' On failure topic is set to Nothing, so callers can rely on it being either a fully
    ''' initialised TopicMarket or nothing.
    ''' </summary>
    Public Shared Shadows Function TryCreateTopic(ByVal TopicID As Integer, ByVal strings As System.Array, ByRef topic As Topic) As Boolean
        Dim newtopic As Topic = Nothing
        newtopic = New TopicMarket(TopicID)
        If newtopic.Init(strings) Then
            topic = newtopic
            Return True
        End If
        topic = Nothing
        Return False
    End Function

    ''' <summary>
    ''' TryGetTopicUpdate
    ''' </summary>
    ''' <param name="market">the market.If nothing then no update is returned</param>
    ''' <param name="updatedata">the updatedata. if returning true then updatedata will be populated else updatedata is unchanged</param>
    ''' <returns>if false then no update is created. if true then update is created</returns>
    ''' <remarks>
    ''' the object handles the topic and market when the market is updated
    ''' </remarks>
    Public Overloads Function TryGetTopicUpdate(ByVal market As Market, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False
        If market IsNot Nothing Then
            If market.ProcessedDetails Then
                Select Case Field
                    Case "ExchangeID"
                        updatedata = New UpdateData(TopicID, market.ExchangeID)
                        bReturn = True
                    Case "ContractID"
                        updatedata = New UpdateData(TopicID, market.ContractID)
                        bReturn = True
                    Case "MarketID"
                        updatedata = New UpdateData(TopicID, market.MarketID)
                        bReturn = True
                    Case "ExchangeDescription"
                        updatedata = New UpdateData(TopicID, market.ExchangeDescription)
                        bReturn = True
                    Case "ContractDescription"
                        updatedata = New UpdateData(TopicID, market.ContractDescription)
                        bReturn = True
                    Case "MarketDescription"
                        updatedata = New UpdateData(TopicID, market.MarketDescription)
                        bReturn = True
                    Case "ShortDescription"
                        updatedata = New UpdateData(TopicID, market.MarketShortDescription)
                        bReturn = True
                    ' Integer year from the yyyymmdd value: for example, 12345678 / 10000 is
                    ' 1234.5678, which truncates to 1234.
                    Case "ExpiryYear"
                        ' this is yyyymmdd  devide by 10000 and get the fraction
                        Dim E As Integer = CInt(Math.Truncate(market.ExpiryDate / 10000))
                        updatedata = New UpdateData(TopicID, E)
                        bReturn = True
                    ' Month from the yyyymmdd value: for example, 12345678 / 100 truncates to
                    ' 123456, and DivRem by 100 leaves the remainder 56.
                    Case "ExpiryMonth"
                        ' this is yyyymmdd  devide by 100 and get the fraction
                        Dim E As Integer = CInt(Math.Truncate(market.ExpiryDate / 100))
                        Dim D As Integer
                        Math.DivRem(E, 100, D)
                        updatedata = New UpdateData(TopicID, D)
                        bReturn = True
                    Case "Currency"
                        updatedata = New UpdateData(TopicID, market.Currency)
                        bReturn = True

                End Select

            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Answers MarketMode with the mode text, and answers the eight bid/offer fields from the book;
    ''' any other field returns False so that another overload can handle it.
    ''' </summary>
    Public Overloads Function TryGetTopicUpdate(ByVal depth As MarketDepth, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False
        If depth IsNot Nothing Then
            Select Case Field
                Case "MarketMode"
                    updatedata = New UpdateData(TopicID, depth.Mode.ToString)
                    bReturn = True
                Case "BestBid", "BestOffer", "BestBidDisplay", "BestOfferDisplay",
                 "Bid", "Offer", "BidDisplay", "OfferDisplay"
                    Dim pricevolume As PriceVolume = Nothing
                    Dim bIsDisplay As Boolean = False
                    Dim bValid As Boolean = True

                    ' Best fields read the depth's display best prices, whatever Level is. Plain
                    ' and Display book fields index the bid or offer list by Level, and if Level
                    ' is past the end (for example Level 3 with two bids, where Count-1 is 1)
                    ' pricevolume stays Nothing and the cell gets an empty string.
                    Select Case Field
                        Case "BestBid"
                            pricevolume = depth.DisplayBestBid
                        Case "BestOffer"
                            pricevolume = depth.DisplayBestOffer
                        Case "BestBidDisplay"
                            pricevolume = depth.DisplayBestBid
                            bIsDisplay = True
                        Case "BestOfferDisplay"
                            pricevolume = depth.DisplayBestOffer
                            bIsDisplay = True
                        Case "Bid"
                            If depth.Bids.Count - 1 >= Level Then
                                pricevolume = depth.Bids.GetByIndex(Level)
                            End If
                        Case "Offer"
                            If depth.Offers.Count - 1 >= Level Then
                                pricevolume = depth.Offers.GetByIndex(Level)
                            End If
                        Case "BidDisplay"
                            If depth.Bids.Count - 1 >= Level Then
                                pricevolume = depth.Bids.GetByIndex(Level)
                                bIsDisplay = True
                            End If
                        Case "OfferDisplay"
                            If depth.Offers.Count - 1 >= Level Then
                                pricevolume = depth.Offers.GetByIndex(Level)
                                bIsDisplay = True
                            End If
                        Case Else
                            bValid = False
                    End Select


                    If bValid Then
                        ' best display might be best implied from a level where total qty<min clip
                        Dim volume As Nullable(Of Integer) = Nothing
                        Dim price As Nullable(Of Price) = Nothing
                        ' A missing or empty price level leaves price and volume as Nothing, which
                        ' leads to an empty string in the volume branch and is passed to
                        ' RTD.TryGetPrice as a Nothing price in the price branch.
                        If pricevolume IsNot Nothing AndAlso Not pricevolume.IsEmpty Then
                            price = pricevolume.Price
                            volume = pricevolume.Volume
                        End If
                        ' "Quantity" is treated like "Volume" here, although Init only accepts
                        ' "Volume" as a format name.
                        Select Case mstrPriceVolume
                            Case "Volume", "Quantity"
                                If volume IsNot Nothing Then
                                    ' Display fields send text so implied quantities can be
                                    ' marked: a volume of 25 becomes "*(25)" for RawImplied,
                                    ' "(25)" for Implied and "25" otherwise, while non-display
                                    ' fields send the number itself.
                                    If bIsDisplay Then
                                        Dim strI As String = ""
                                        Select Case pricevolume.ImpliedPriceType
                                            Case ImpliedPriceType.RawImplied : strI = "*({0})"
                                            Case ImpliedPriceType.Implied : strI = "({0})"
                                            Case Else : strI = "{0}"
                                        End Select
                                        updatedata = New UpdateData(TopicID, String.Format(strI, pricevolume.Volume))
                                    Else
                                        updatedata = New UpdateData(TopicID, pricevolume.Volume)
                                    End If
                                    bReturn = True
                                Else
                                    ' An empty string is sent, not False, so a level that
                                    ' disappears clears the cell instead of leaving its last
                                    ' value.
                                    updatedata = New UpdateData(TopicID, "")
                                    bReturn = True
                                End If
                            Case Else
                                Dim E As Object = Nothing
                                ' Any other format is passed to RTD.TryGetPrice with the depth's
                                ' market, and a failed conversion still returns True with an empty
                                ' value.
                                If RTD.TryGetPrice(price, depth.Market, mstrPriceVolume, E) Then
                                    updatedata = New UpdateData(TopicID, E)
                                    bReturn = True
                                Else
                                    updatedata = New UpdateData(TopicID, "")
                                    bReturn = True
                                End If
                        End Select
                    End If
            End Select

        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Handles only LastTrade and TotalTradedVolume; other fields return False and updatedata is
    ''' left unchanged.
    ''' </summary>
    Public Overloads Function TryGetTopicUpdate(ByVal trade As MarketTrade, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False
        If trade IsNot Nothing Then
            Dim pricevolume As PriceVolume = Nothing
            Select Case Field
                Case "LastTrade"
                    pricevolume = trade.LastTrade
                    ' A missing or empty last trade still produces an update, with an empty
                    ' string, so the cell is cleared.
                    If pricevolume IsNot Nothing AndAlso Not pricevolume.IsEmpty Then
                        Select Case mstrPriceVolume
                            Case "Volume", "Quantity"
                                ' The volume is sent as a number, with no implied-price marking,
                                ' unlike the display book fields.
                                updatedata = New UpdateData(TopicID, pricevolume.Volume)
                                bReturn = True
                            Case Else
                                Dim E As Object = Nothing
                                ' The price is formatted for the trade's market using the stored
                                ' format; failure produces an empty string but still counts as an
                                ' update.
                                If RTD.TryGetPrice(pricevolume.Price, trade.Market, mstrPriceVolume, E) Then
                                    updatedata = New UpdateData(TopicID, E)
                                    bReturn = True
                                Else
                                    updatedata = New UpdateData(TopicID, "")
                                    bReturn = True
                                End If
                        End Select
                    Else
                        updatedata = New UpdateData(TopicID, "")
                        bReturn = True
                    End If
                Case "TotalTradedVolume"
                    ' Sent as the raw total, whatever format was requested.
                    updatedata = New UpdateData(TopicID, trade.TotalTradedVolume)
                    bReturn = True
            End Select
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Settlement and SettlementHeld each go through RTD.TryGetPrice with the stored format and
    ''' always return True, using an empty string when formatting fails; other fields return False.
    ''' </summary>
    Public Overloads Function TryGetTopicUpdate(ByVal settlement As Settlement, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False
        If settlement IsNot Nothing Then
            Select Case Field
                Case "Settlement"
                    Dim n As Object = Nothing
                    If RTD.TryGetPrice(settlement.SettlementPrice, settlement.Market, PriceVolume, n) Then
                        updatedata = New UpdateData(TopicID, n)
                        bReturn = True
                    Else
                        updatedata = New UpdateData(TopicID, "")
                        bReturn = True
                    End If
                    bReturn = True
                Case "SettlementHeld"
                    Dim n As Object = Nothing
                    If RTD.TryGetPrice(settlement.SettlementHeldPrice, settlement.Market, PriceVolume, n) Then
                        updatedata = New UpdateData(TopicID, n)
                        bReturn = True
                    Else
                        updatedata = New UpdateData(TopicID, "")
                        bReturn = True
                    End If
            End Select
        End If
        Return bReturn
    End Function


    ''' <summary>
    ''' High and Low are formatted like settlement prices: the value from RTD.TryGetPrice when it
    ''' succeeds, otherwise an empty string, and True in both cases; other fields return False.
    ''' </summary>
    Public Overloads Function TryGetTopicUpdate(ByVal highlow As HighLow, ByRef updatedata As UpdateData) As Boolean
        Dim bReturn As Boolean = False
        If highlow IsNot Nothing Then
            Select Case Field
                Case "High"
                    Dim n As Object = Nothing
                    If RTD.TryGetPrice(highlow.HighPrice, highlow.Market, PriceVolume, n) Then
                        updatedata = New UpdateData(TopicID, n)
                        bReturn = True
                    Else
                        updatedata = New UpdateData(TopicID, "")
                        bReturn = True
                    End If
                Case "Low"
                    Dim n As Object = Nothing
                    If RTD.TryGetPrice(highlow.LowPrice, highlow.Market, PriceVolume, n) Then
                        updatedata = New UpdateData(TopicID, n)
                        bReturn = True
                    Else
                        updatedata = New UpdateData(TopicID, "")
                        bReturn = True
                    End If
            End Select
        End If
        Return bReturn
    End Function
End Class
