Imports System.Globalization

''' <summary>
''' Helpers about markets and contracts shared by the API and the front-end: contract kinds read
''' from descriptions, expiry display, depth subscription levels, strategy abbreviations and
''' option strikes.
''' </summary>
Public Module MarketUtil

    Private ReadOnly mcsMonthCodes As String = "FGHJKMNQUVXZ"

    ''' <summary>An E-mini contract, by its description ("E-mini S&amp;P 500", "Emini …").</summary>
    Public Function IsEMiniContract(ByVal psDescription As String) As Boolean
        If String.IsNullOrEmpty(psDescription) Then Return False
        Dim s As String = psDescription.Replace("-", "").Replace(" ", "")
        Return s.IndexOf("emini", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>A weekly (options) contract, by its description.</summary>
    Public Function IsWeeklyContract(ByVal psDescription As String) As Boolean
        If String.IsNullOrEmpty(psDescription) Then Return False
        Return psDescription.IndexOf("weekly", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' The expiry (yyyymmdd, day 00 for a month, or yyyymm) as shown: Code gives the futures month code and
    ''' two-digit year ("Z24"); Date_Format gives "MMM yy" ("Dec 24"). 0 gives "".
    ''' </summary>
    Public Function GetExpiryDate(ByVal piExpiry As Integer, ByVal penMode As ExpiryDisplayMode) As String
        If piExpiry <= 0 Then Return ""
        ' yyyymmdd, or yyyymm for a month.
        Dim liYearMonth As Integer = If(piExpiry >= 10000000, piExpiry \ 100, piExpiry)
        Dim liYear As Integer = liYearMonth \ 100
        Dim liMonth As Integer = liYearMonth Mod 100
        If liMonth < 1 OrElse liMonth > 12 Then Return piExpiry.ToString(CultureInfo.InvariantCulture)
        Dim ldExpiry As New Date(liYear, liMonth, 1)
        Select Case penMode
            Case ExpiryDisplayMode.Code
                Return mcsMonthCodes(liMonth - 1) & ldExpiry.ToString("yy", CultureInfo.InvariantCulture)
            Case Else
                Return ldExpiry.ToString("MMM yy", CultureInfo.CurrentCulture)
        End Select
    End Function

    ''' <summary>The fuller of the two buffers: the current one when it already gives what is required.</summary>
    Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer, ByVal penCurrent As DepthBuffer) As DepthBuffer
        If penCurrent <> DepthBuffer.None AndAlso IsDepthBufferSet(penRequired, penCurrent) Then Return penCurrent
        Return penRequired
    End Function

    ''' <summary>The deeper of the two level settings.</summary>
    Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels, ByVal penCurrent As DepthLevels) As DepthLevels
        If penCurrent >= penRequired Then Return penCurrent
        Return penRequired
    End Function

    ''' <summary>
    ''' True when a subscription with buffer penCheckIn delivers what penCheckFor asks for: the same
    ''' buffer or the feed a market subscribes for it, or any subscription for None, or a trade feed
    ''' when trades are asked for. A change that names no buffer (the contract quote feed's) reaches
    ''' every listener.
    ''' </summary>
    Public Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
        If penCheckFor = DepthBuffer.None Then Return True
        If penCheckIn = DepthBuffer.None Then Return True
        If penCheckFor = penCheckIn OrElse GetSubscribedFeed(penCheckFor) = penCheckIn Then Return True
        If penCheckFor = DepthBuffer.Trades Then Return IsDepthTradeFeed(penCheckIn)
        Return False
    End Function

    ''' <summary>
    ''' The feed Market.DepthSubscribe subscribes for a buffer (its GetBufferTradeFeed): the book and
    ''' trade feeds, the implied ones as their plain form, any other buffer as Book_Trades.
    ''' </summary>
    Private Function GetSubscribedFeed(ByVal penDepthBuffer As DepthBuffer) As DepthBuffer
        Select Case penDepthBuffer
            Case DepthBuffer.Full_BookImplied_TradesAggregated : Return DepthBuffer.BookImplied_TradesAggregated
            Case DepthBuffer.All_BookImplied_Trades : Return DepthBuffer.Book_Trades
            Case DepthBuffer.Top_BookImplied_Trades : Return DepthBuffer.Top_Book_Trades
            Case DepthBuffer.Full_BookImplied_TradesTickByTick : Return DepthBuffer.None
            Case DepthBuffer.None, DepthBuffer.Top_Book_Trades, DepthBuffer.Book_Trades, DepthBuffer.BookImplied_TradesAggregated
                Return penDepthBuffer
        End Select
        Return DepthBuffer.Book_Trades
    End Function

    ''' <summary>Buffers whose feed carries the trades.</summary>
    Public Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Select Case penDepthBuffer
            Case DepthBuffer.Book_Trades, DepthBuffer.Top_Book_Trades, DepthBuffer.BookImplied_TradesAggregated,
                 DepthBuffer.Full_BookImplied_TradesAggregated, DepthBuffer.All_BookImplied_Trades,
                 DepthBuffer.Top_BookImplied_Trades, DepthBuffer.Full_BookImplied_TradesTickByTick,
                 DepthBuffer.Trades, DepthBuffer.SmartTrade, DepthBuffer.TradeHistory
                Return True
        End Select
        Return False
    End Function

    ''' <summary>The short form of a strategy type shown before a spread's description.</summary>
    Public Function GetStrategyAbbreviation(ByVal penStrategyType As StrategyType) As String
        Select Case penStrategyType
            Case StrategyType.None, StrategyType.Outright : Return ""
            Case StrategyType.CalendarSpread : Return "CS"
            Case StrategyType.IntercommoditySpread : Return "IS"
            Case StrategyType.Butterfly : Return "BF"
            Case StrategyType.CondorSpread : Return "CF"
            Case StrategyType.Pack : Return "PK"
            Case StrategyType.Bundle : Return "BD"
            Case StrategyType.Strip : Return "SR"
            Case StrategyType.Crack : Return "CK"
            Case StrategyType.Crush : Return "CR"
            Case StrategyType.DoubleCalendarSpread : Return "DC"
            Case StrategyType.ReverseCalendar : Return "RC"
            Case StrategyType.PackButterfly : Return "PB"
            Case StrategyType.UDS : Return "UDS"
            Case Else : Return penStrategyType.ToString()
        End Select
    End Function

    ''' <summary>
    ''' The strike of an option market read from its details text (for example "C 4500", "4500 P"
    ''' or "4500"); other contract types have none (an empty one, as a market starts with).
    ''' </summary>
    Public Function GetMarketStrikeDetails(ByVal penContractType As ContractType, ByVal psDetails As String) As MarketStrikeDetails
        Select Case penContractType
            Case ContractType.Option, ContractType.Call, ContractType.Put, ContractType.VanillaOption, ContractType.AmericanOption, ContractType.AsianOption, ContractType.QuantoOption
                If String.IsNullOrWhiteSpace(psDetails) Then Return New MarketStrikeDetails
                For Each sPart As String In psDetails.Split(New Char() {" "c, "|"c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim s As String = sPart.Trim().TrimStart("C"c, "P"c, "c"c, "p"c).TrimEnd("C"c, "P"c, "c"c, "p"c)
                    Dim dbl As Double
                    If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, dbl) Then
                        Return New MarketStrikeDetails(dbl, s)
                    End If
                Next
        End Select
        Return New MarketStrikeDetails
    End Function

End Module
