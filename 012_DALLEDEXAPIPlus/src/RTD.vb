''' <summary>
''' Builds the spreadsheet formulas ("Copy RTD Link") that read a market, account or position field
''' through the Excel add-in's worksheet functions (T4.Market.*, T4.Account.*, T4.Position.*), which in
''' turn ask the RTD server hosted by the front-end (RTDHost). A grid column name is mapped to the
''' add-in's function; an unsupported column returns False and leaves the link untouched.
''' Prices come out in the format the add-in is set to with T4.PriceDisplay; volumes are always raw.
''' </summary>
Public NotInheritable Class RTD

    ''' <summary>
    ''' Lists the add-in's account fields that a column named "Account" plus the field maps to
    ''' directly, for example "AccountPL" to "PL". HashSet(Of String) with its default comparer
    ''' matches case-sensitively, so "Accountpl" finds nothing.
    ''' </summary>
    Private Shared ReadOnly mastrAccountFields As New HashSet(Of String)({
        "AccountID", "MinBalance", "Name", "NetEquity", "Number", "Firm", "WarningSummary", "Balance", "Cash", "Margin",
        "WorkingDelta", "FilledDelta", "PL", "OvernightUPL", "RPL", "LossLimitPercent", "LossLimit", "WarningMargin",
        "WarningPL", "WarningLL", "WarningWorst", "WarningThresholdMargin", "WarningThresholdPL", "WarningThresholdLL",
        "WarningThresholdWorst", "WorkingOrders", "WorkingQuantity", "DayBuys", "DaySells", "Mode", "MaxPosition",
        "Premium", "SettlementPL", "Status", "PLPercent", "FeesAndCommissions", "NetSettlementPL", "NetPL", "DayPL",
        "NetLiq", "ImportedNetLiq", "ImportedNetLiqDate", "PrevImportedNetLiq", "PrevImportedNetLiqDate",
        "NetEquitySettle", "NetEquityMidPoint", "NetEquityTheo", "UPLPrevDaySettleToHeldSettle", "UPL",
        "UPLCurDayHeldSettle", "UPLSettle", "UPLPrevDayMidPrice", "UPLCurDayMidPrice", "UPLMidPrice", "UPLPrevDayTheo",
        "UPLCurDayTheo", "UPLTheo"})

    ''' <summary>
    ''' Lists the position fields for columns named "Position" plus a field, for example
    ''' "PositionDayPL" to "DayPL". As with the account set, matching is case-sensitive.
    ''' </summary>
    Private Shared ReadOnly mastrPositionFields As New HashSet(Of String)({
        "AverageOpenPrice", "Buys", "Sells", "DayBuys", "DaySells", "WorkingBuys", "WorkingSells", "UPL", "RPL",
        "UPLTrade", "OvernightUPL", "BuyFillPriceTotal", "SellFillPriceTotal", "BuyFillPriceDayTotal",
        "SellFillPriceDayTotal", "OpenPriceTotal", "OpenVolume", "OvernightPriceTotal", "OvernightPosition", "Margin",
        "PrevMargin", "MP", "Premium", "Net", "DayNet", "PrevNet", "Worst", "PL", "PLTrade", "DayPL", "DayPLTrade",
        "UPLUSD", "UPLTUSD", "DayRPL", "DayRPLUSD", "DayUPL", "DayUPLUSD", "DayUPLTrade", "DayUPLTUSD",
        "UPLPrevDayHeldSettleSettle", "UPLCurDayHeldSettle", "UPLSettle", "UPLPrevDayMidPrice", "UPLCurDayMidPrice",
        "UPLMidPrice", "UPLPrevDayTheo", "UPLCurDayTheo", "UPLTheo", "FeesAndCommissions", "TradeDate",
        "AverageLongPrice", "AverageShortPrice", "DayAverageLongPrice", "DayAverageShortPrice"})

    ''' <summary>
    ''' All members are Shared, and the private constructor prevents any instance from being
    ''' created.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Market "

    ''' <summary>
    ''' Only the mapping is checked here: the mapped field name is thrown away and no market is
    ''' needed.
    ''' </summary>
    Public Shared Function IsMarketFieldSupported(ByVal fieldalias As String) As Boolean
        Dim sField As String = Nothing
        Return TryGetMarketField(fieldalias, sField)
    End Function

    ''' <summary>
    ''' This overload passes PriceDisplayMode.Price_Format on to the overload below.
    ''' </summary>
    Public Shared Function TryGetMarketLink(ByVal market As Market, ByVal fieldalias As String, ByRef link As String) As Boolean
        Return TryGetMarketLink(market, fieldalias, PriceDisplayMode.Price_Format, link)
    End Function

    ''' <summary>
    ''' The link is assigned only on success; on False, whatever the caller passed in link stays as
    ''' it was. For example, "LastTradePrice" on a market with exchange EX, contract CT and ID MK
    ''' gives =T4.Market.LastTrade("EX","CT","MK").
    ''' </summary>
    Public Shared Function TryGetMarketLink(ByVal market As Market, ByVal fieldalias As String, ByVal display As PriceDisplayMode, ByRef link As String) As Boolean
        Dim sField As String = Nothing
        If market Is Nothing OrElse Not TryGetMarketField(fieldalias, sField) Then Return False

        link = String.Format("=T4.Market.{0}({1})", sField, MarketArgs(market))
        Return True
    End Function

    ''' <summary>A field at one depth level (0 is the best price): BidPrice, OfferPrice, BidVolume, OfferVolume.</summary>
    Public Shared Function TryGetMarketLink(ByVal market As Market, ByVal fieldalias As String, ByVal display As PriceDisplayMode, ByVal level As Integer, ByRef link As String) As Boolean
        ' The alias is checked before the market and level, so an unknown alias returns False even
        ' with a valid market.
        Dim sField As String
        Select Case fieldalias
            Case "BidPrice" : sField = "Bid"
            Case "OfferPrice" : sField = "Offer"
            Case "BidVolume" : sField = "BidVolume"
            Case "OfferVolume" : sField = "OfferVolume"
            Case Else : Return False
        End Select
        ' A negative level is rejected. Level 2 of "BidPrice" gives
        ' =T4.Market.Bid("EX","CT","MK",2).
        If market Is Nothing OrElse level < 0 Then Return False

        link = String.Format("=T4.Market.{0}({1},{2})", sField, MarketArgs(market), level)
        Return True
    End Function

    Public Shared Function TryGetMarketField(ByVal fieldalias As String, ByRef field As String) As Boolean
        Select Case fieldalias
            ' Both column names read the same add-in field, Description.
            Case "Contract", "ContractDescription" : field = "Description"
            Case "High" : field = "High"
            Case "Low" : field = "Low"
            Case "LastTradePrice" : field = "LastTrade"
            Case "LastTradeVolume" : field = "LastTradeVolume"
            Case "NetChange" : field = "NetChange"
            Case "LastSettlement" : field = "Settlement"
            Case "HeldSettlement" : field = "SettlementHeld"
            Case "BestBidPrice" : field = "BestBid"
            Case "BestOfferPrice" : field = "BestOffer"
            Case "BestBidVolume" : field = "BestBidVolume"
            Case "BestOfferVolume" : field = "BestOfferVolume"
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Market.Exchange and Market.Contract are read without null checks, so the market must have
    ''' both set. The three arguments are always exchange, contract and market ID, in that order.
    ''' </summary>
    Private Shared Function MarketArgs(ByVal market As Market) As String
        Return String.Format("{0},{1},{2}", Quote(market.Exchange.ExchangeID), Quote(market.Contract.ContractID), Quote(market.MarketID))
    End Function

#End Region

#Region " Account "

    Public Shared Function IsAccountFieldSupported(ByVal fieldalias As String) As Boolean
        Dim sField As String = Nothing
        Return TryGetAccountField(fieldalias, sField)
    End Function

    Public Shared Function TryGetAccountLink(ByVal account As Account, ByVal fieldalias As String, ByRef link As String) As Boolean
        Dim sField As String = Nothing
        If account Is Nothing OrElse Not TryGetAccountField(fieldalias, sField) Then Return False

        ' The account is named only by its quoted account number.
        link = String.Format("=T4.Account.{0}({1})", sField, Quote(account.AccountNumber))
        Return True
    End Function

    ''' <summary>Account board columns are "Account" and the add-in's field name, but for the few named here.</summary>
    Public Shared Function TryGetAccountField(ByVal fieldalias As String, ByRef field As String) As Boolean
        ' "AccountNumber", "AccountName" and "AccountAccountID" would give the same fields through
        ' the prefix fallback. The other cases are needed because the text after the prefix
        ' differs from the add-in's name: for "AccountUPLTotalSettle" the remainder
        ' "UPLTotalSettle" is not in the set.
        Select Case fieldalias
            Case "AccountNumber" : field = "Number"
            Case "AccountName" : field = "Name"
            Case "AccountAccountID" : field = "AccountID"
            Case "AccountUPLPrevDayHeldSettleSettle" : field = "UPLPrevDaySettleToHeldSettle"
            Case "AccountUPLTotalSettle" : field = "UPLSettle"
            Case "AccountUPLTotalMidPrice" : field = "UPLMidPrice"
            Case "AccountUPLTotalTheo" : field = "UPLTheo"
            Case Else : Return TryGetPrefixedField(fieldalias, "Account", mastrAccountFields, field)
        End Select
        Return True
    End Function

#End Region

#Region " Position "

    Public Shared Function IsPositionFieldSupported(ByVal fieldalias As String) As Boolean
        Dim sField As String = Nothing
        Return TryGetPositionField(fieldalias, sField)
    End Function

    Public Shared Function TryGetPositionLink(ByVal position As Position, ByVal fieldalias As String, ByVal display As PriceDisplayMode, ByRef link As String) As Boolean
        Dim sField As String = Nothing
        If position Is Nothing OrElse Not TryGetPositionField(fieldalias, sField) Then Return False

        ' The account number is followed by the market's three arguments. For example,
        ' "NetPosition" gives =T4.Position.Net("A1","EX","CT","MK").
        link = String.Format("=T4.Position.{0}({1},{2})", sField, Quote(position.Account.AccountNumber), MarketArgs(position.Market))
        Return True
    End Function

    ''' <summary>Account board columns are "Position" and the add-in's field name, but for the few named here;
    ''' the quote board's position columns are named without the prefix.</summary>
    Public Shared Function TryGetPositionField(ByVal fieldalias As String, ByRef field As String) As Boolean
        Select Case fieldalias
            Case "NetPosition" : field = "Net"
            ' These are the quote board's unprefixed names. "PositionWorkingBuys" also works,
            ' through the prefix fallback, because "WorkingBuys" is in the set.
            Case "WorkingBuys", "WorkingSells" : field = fieldalias
            Case "PositionAvgLongFillPrice" : field = "AverageLongPrice"
            Case "PositionAvgShortFillPrice" : field = "AverageShortPrice"
            Case "PositionDayAvgLongFillPrice" : field = "DayAverageLongPrice"
            Case "PositionDayAvgShortFillPrice" : field = "DayAverageShortPrice"
            Case "PositionUPLTotalSettle" : field = "UPLSettle"
            Case "PositionUPLTotalMidPrice" : field = "UPLMidPrice"
            Case "PositionUPLTotalTheo" : field = "UPLTheo"
            Case Else : Return TryGetPrefixedField(fieldalias, "Position", mastrPositionFields, field)
        End Select
        Return True
    End Function

#End Region

    ''' <summary>A column named the prefix and one of the add-in's fields gives that field.</summary>
    Private Shared Function TryGetPrefixedField(ByVal fieldalias As String, ByVal prefix As String, ByVal fields As HashSet(Of String), ByRef field As String) As Boolean
        ' A null alias returns False. An alias that is just the prefix leaves an empty remainder,
        ' which is not in the set, so it also returns False. StartsWith without a comparison
        ' argument compares using the current culture.
        If fieldalias Is Nothing OrElse Not fieldalias.StartsWith(prefix) Then Return False
        Dim sRest As String = fieldalias.Substring(prefix.Length)
        If Not fields.Contains(sRest) Then Return False
        field = sRest
        Return True
    End Function

    Private Shared Function Quote(ByVal value As String) As String
        ' Embedded double quotes are doubled, as a formula string literal needs; for example, a"b
        ' becomes "a""b". A null value becomes "".
        Return """" & If(value, "").Replace("""", """""") & """"
    End Function

End Class
