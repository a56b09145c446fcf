' Helper types behind the options analyzer form, split into market snapshots, per-account position
' totals, previous-day valuation and an account report row. MarketInfo copies a market's
' identifiers, descriptions, strike and currency rate once, in its constructor. NetPositionInfo is
' filled trade by trade through Add, which keeps a net volume and a running average cash per
' bucket: previous day, current day, current-day long and short, and total. GetNet, GetAvgCash and
' GetTheoreticalPL then choose buckets from the AnalyzerFormConfig, and the previous-day P&L
' compares the current cash with the value from PreviousValueCalculator. Most methods trace
' exceptions and return a default instead of throwing.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath.Util

Imports T4.Core
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Portfolio.Config
Imports DALLEDEX.T4Screen2.Portfolio.Reports
Imports DALLEDEX.T4Screen2.Portfolio.RecordSupported

Namespace Portfolio
    Partial Public Class frmOptionsAnalyzer
        Inherits frmCore
        Implements IConfigHost, IConfigurable

        ''' <summary>
        ''' Undefined is 0, so a variable or field of this enum starts out as Undefined until it is
        ''' set.
        ''' </summary>
        Private Enum DisplaySignType
            Undefined = 0
            Negative = 1
            PositiveAndNegative = 2
        End Enum

    End Class

    ''' <summary>
    ''' Read-only snapshot of one market, taken when it is constructed, so later reads do not go
    ''' back to the live Market object. Equality and hashing use MarketID only, so two snapshots of
    ''' the same market match in dictionaries and sets even when other fields differ.
    ''' </summary>
    Friend Class MarketInfo
        Implements IEquatable(Of MarketInfo)

        Public ReadOnly Description As String
        Public ReadOnly ContractDescription As String
        Public ReadOnly ExchangeDesription As String
        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly MarketID As String
        Public ReadOnly UndMarketID As String
        Public ReadOnly CallPut As OptionsMath.CallPutType
        Public ReadOnly FutureOption As OptionsMath.FutureOptionType
        ''' <summary>
        ''' The initializer runs before the constructor body, so CurrencyRate stays 1.0 unless a
        ''' market is given and its contract currency is looked up below.
        ''' </summary>
        Public ReadOnly CurrencyRate As Double = 1.0
        Public ReadOnly StrikeDisplay As String = ""
        Public ReadOnly StrikeCash As Double?
        Public ReadOnly Expiry As Integer
        Public ReadOnly LastTradingDate As Date

        Public ReadOnly ConvDef As PriceConversionDefinition
        Public ReadOnly Market As Market
        Public ReadOnly Contract As Contract

        ''' <summary>
        ''' Passing Nothing leaves every field at its default, with CurrencyRate 1.0, StrikeDisplay
        ''' empty and StrikeCash without a value.
        ''' </summary>
        Public Sub New(ByVal poMarket As Market)
            Me.CurrencyRate = CurrencyRate
            Me.Market = poMarket
            If poMarket IsNot Nothing Then
                Me.Contract = poMarket.Contract

                ' The conversion definition is built from the market's minimum increment,
                ' decimals, point value and price code, which fixes how this market's prices are
                ' turned into cash and text.
                Me.ConvDef = New PriceConversionDefinition(poMarket.MinPriceIncrement, poMarket.Decimals, poMarket.PointValue, poMarket.PriceCode)
                Me.ExchangeID = poMarket.Exchange.ExchangeID
                Me.ContractID = poMarket.Contract.ContractID
                Me.MarketID = poMarket.MarketID
                Me.Description = poMarket.Display.Description(True)
                Me.ExchangeDesription = poMarket.Exchange.Description
                Me.ContractDescription = poMarket.Contract.Display.Description(True)
                Me.Expiry = poMarket.ExpiryDate
                Me.LastTradingDate = poMarket.LastTradingDate
                ' FutureOption and CallPut both come from the contract type, and CallPut also
                ' decides below whether a strike is computed.
                Me.FutureOption = OptionsMath.Util.Modeling.GetFutureOption(poMarket.ContractType)
                ' Rate of the contract's currency, taken from the host's currency data;
                ' theoretical P&L elsewhere multiplies cash differences by a rate like this one.
                Me.CurrencyRate = GlobalCore.Host.CurrencyData.GetCurrency(poMarket.Contract.Currency).Rate
                Me.CallPut = OptionsMath.Util.Modeling.GetCallPut(poMarket.ContractType)
                ' A stock, and a future without an underlying, is treated as its own underlying.
                If poMarket.ContractType = ContractType.Stock OrElse (Me.FutureOption = OptionsMath.FutureOptionType.Future AndAlso poMarket.Underlying Is Nothing) Then
                    Me.UndMarketID = poMarket.MarketID
                Else
                    ' An option or other derivative with no underlying leaves UndMarketID and the
                    ' strike fields unset.
                    If poMarket.Underlying IsNot Nothing Then
                        Me.UndMarketID = poMarket.Underlying.MarketID

                        ' Only call or put markets get a strike; any other derivative with an
                        ' underlying gets just the underlying's ID.
                        If Me.CallPut <> OptionsMath.CallPutType.Undefined Then
                            ' The strike is priced in the terms of the underlying (or the market
                            ' itself if there is none), so StrikeCash can be compared directly
                            ' with underlying cash prices.
                            Me.StrikeCash = Price.ToCash(poMarket.GetUnderlyingOrSelf(), poMarket.StrikePrice)
                            Me.StrikeDisplay = Price.ToStrikeDisplay(poMarket.GetUnderlyingOrSelf(), poMarket.StrikePrice)
                        End If
                    End If
                End If

            End If

        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("ExchangeID:{0} ContractID:{1} MarketID:{2} UnderlyingMarketID:{3} Description:{4} CallPut:{5} FutureOption:{6} CurrencyRate:{7} StrikeDisplay:{8} StrikeCash:{9} Expiry:{10} {11}", Me.ExchangeID, Me.ContractID, Me.MarketID, Me.UndMarketID, Me.Description, Me.CallPut, Me.FutureOption, Me.CurrencyRate, Me.StrikeDisplay, Me.StrikeCash.GetValueOrDefault(), Me.Expiry, Me.ConvDef)

        End Function
        ''' <summary>
        ''' Used where a MarketInfo is needed but no market is known; the result has every
        ''' identifier at Nothing.
        ''' </summary>
        Public Shared Function CreateDefaultInfo() As MarketInfo
            Return New MarketInfo(Nothing)
        End Function

        ''' <summary>
        ''' TryCast turns any object that is not a MarketInfo into Nothing, which Equals1 treats as
        ''' not equal.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Equals1(TryCast(obj, MarketInfo))
        End Function

        ''' <summary>
        ''' Two snapshots are equal when their MarketID strings match exactly, with case
        ''' significant; Nothing is never equal.
        ''' </summary>
        Public Overloads Function Equals1(ByVal other As MarketInfo) As Boolean Implements IEquatable(Of MarketInfo).Equals
            Dim blnEqual = False
            If other IsNot Nothing Then
                If Me.MarketID.Equals(other.MarketID) Then
                    blnEqual = True
                End If
            End If
            Return blnEqual
        End Function

        ''' <summary>
        ''' Hashes the same field that Equals1 compares, so equal snapshots always land in the same
        ''' hash bucket.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me.MarketID.GetHashCode()
        End Function
    End Class


    ''' <summary>
    ''' Running position of one account in one market, built from individual trades. Each bucket
    ''' keeps a signed net volume and a weighted average cash that is updated as each trade is
    ''' added.
    ''' </summary>
    Friend Class NetPositionInfo
        ''' <summary>
        ''' Keyed by trade UniqueID so a trade delivered twice is counted once.
        ''' </summary>
        Private moTradeInfoList As New Dictionary(Of String, TradeInfo)
        Private mstrSeriesID As String
        Private meCallPut As OptionsMath.CallPutType = OptionsMath.CallPutType.Undefined

        ''' <summary>
        ''' Returns False and leaves netpositioninfo unchanged when the account or market is blank
        ''' or whitespace; exchange and contract may be blank. The new instance starts empty until a
        ''' trade is added.
        ''' </summary>
        Public Shared Function TryCreateNetPositionInfo(ByVal accountid As String, ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String, ByRef netpositioninfo As NetPositionInfo) As Boolean
            Dim blnSucceeded = False

            Try
                If Not String.IsNullOrWhiteSpace(accountid) AndAlso Not String.IsNullOrWhiteSpace(marketid) Then
                    netpositioninfo = New NetPositionInfo(accountid, exchangeid, contractid, marketid)
                    blnSucceeded = True
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")

            End Try

            Return blnSucceeded

        End Function

        ''' <summary>
        ''' Bare bones constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' No account or market is set, so a position built this way has Nothing identifiers
            ' and stays empty.
            Me.mblnIsEmpty = True

        End Sub

        Private Sub New(ByVal accountid As String, ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String)
            Try
                ' The account is upper-cased here and in GetUniqueID, so positions looked up with
                ' differently cased account numbers resolve to the same key.
                Me.AccountID = accountid.ToUpper()
                Me.MarketID = marketid
                Me.ExchangeID = exchangeid
                Me.ContractID = contractid
                Me.UniqueID = GetUniqueID(accountid, marketid)
                Me.mblnIsEmpty = True

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")

            End Try

        End Sub

        ''' <summary>
        ''' Key: UniqueID, Value: TradeInfo 
        ''' </summary>
        ''' <remarks>
        ''' UniqueID
        ''' </remarks>
        Public Sub Add(ByVal tradeinfo As TradeInfo)
            Try
                If moTradeInfoList.ContainsKey(tradeinfo.UniqueID) = False Then
                    moTradeInfoList(tradeinfo.UniqueID) = tradeinfo

                    'This Trade is a part of a Volatility on a Option, so take the Trades and build the Net and AvgCash fields for the Volatility on an option row.
                    Dim iSignedVolume As Integer = tradeinfo.Volume * tradeinfo.BuySell
                    Dim dblSignedTradeCash As Double = tradeinfo.TradeCash * iSignedVolume
                    Dim iNet As Integer
                    Dim dblAvgCash As Double
                    If (tradeinfo.Inventory = InventoryType.PreviousDay) Then
                        'Modify NetPreviousDay and AvgCashPreviousDay values
                        iNet = Me.miNetPreviousDay + iSignedVolume
                        ' An Integer used as a condition is True when non-zero; a net of zero
                        ' resets the average to 0 instead of dividing by zero.
                        If iNet Then
                            ' Weighted average: old average times old net plus this trade's signed
                            ' cash, over the new net. Example: net 10 at average 5, then signed
                            ' volume -4 at cash 6 gives (50 - 24) / 6 ≈ 4.33 with net 6.
                            dblAvgCash = ((Me.AvgCashPreviousDay * Me.NetPreviousDay) + dblSignedTradeCash) / iNet
                        Else
                            dblAvgCash = 0
                        End If
                        Me.miNetPreviousDay = iNet
                        Me.mdblAvgCashPreviousDay = dblAvgCash
                    Else
                        'Modify NetCurrentDay and AvgCashCurrentDay values
                        iNet = Me.miNetCurrentDay + iSignedVolume
                        If iNet Then
                            dblAvgCash = ((Me.AvgCashCurrentDay * Me.NetCurrentDay) + dblSignedTradeCash) / iNet
                        Else
                            dblAvgCash = 0
                        End If
                        Me.miNetCurrentDay = iNet
                        Me.mdblAvgCashCurrentDay = dblAvgCash

                        ' Only current-day trades are split into long and short buckets;
                        ' previous-day inventory keeps one combined net and average.
                        If tradeinfo.BuySell = BuySell.Buy Then
                            'Handle the long side of the ledger for theoretical P&L
                            'Modify NetCurrentDayLong and AvgCashCurrentDayLong values
                            iNet = Me.miNetCurrentDayLong + iSignedVolume
                            If iNet Then
                                dblAvgCash = ((Me.AvgCashCurrentDayLong * Me.NetCurrentDayLong) + dblSignedTradeCash) / iNet
                            Else
                                dblAvgCash = 0
                            End If
                            Me.miNetCurrentDayLong = iNet
                            Me.mdblAvgCashCurrentDayLong = dblAvgCash

                        ElseIf tradeinfo.BuySell = BuySell.Sell Then
                            'Handle the short side of the ledger for theoretical P&L
                            'Modify NetCurrentDayShort and AvgCashCurrentDayShort values
                            iNet = Me.miNetCurrentDayShort + iSignedVolume
                            If iNet Then
                                dblAvgCash = ((Me.AvgCashCurrentDayShort * Me.NetCurrentDayShort) + dblSignedTradeCash) / iNet
                            Else
                                dblAvgCash = 0
                            End If

                            Me.miNetCurrentDayShort = iNet
                            Me.mdblAvgCashCurrentDayShort = dblAvgCash

                        End If

                    End If
                    'Always calculate the full Net and AvgCash
                    iNet = Me.miNet + iSignedVolume
                    If iNet Then
                        dblAvgCash = ((Me.AvgCash * Me.Net) + dblSignedTradeCash) / iNet
                    Else
                        dblAvgCash = 0
                    End If
                    Me.miNet = iNet
                    Me.mdblAvgCash = dblAvgCash

                    'Used for report data only
                    mblnIsEmpty = False

                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")

            End Try

        End Sub

        ''' <summary>
        ''' PreviousDay values previous-day inventory against the previous-day cash value;
        ''' CurrentDay values the long and short current-day buckets against their own averages.
        ''' Total sums the two by calling this method recursively with the same arguments. A case
        ''' that is skipped, an unmatched type, or an exception gives 0.
        ''' </summary>
        Public Function GetTheoreticalPL(ByVal theoprofitlosstype As TheoreticalProfitLossType, ByVal currentcash As Double, ByVal currencyrate As Double, ByVal config As AnalyzerFormConfig) As Double

            Dim dblTheoreticalPL As Double = 0.0

            Try
                Dim dblPrevCash As Double?
                dblPrevCash = Nothing

                Dim dblPrevDayTheoPL As Double = 0.0
                Dim dblCurrentDayShortTheoPL As Double = 0.0
                Dim dblCurrentDayLongTheoPL As Double = 0.0
                Dim dblCurrentDayTheoPL As Double = 0.0

                Select Case theoprofitlosstype
                    Case TheoreticalProfitLossType.PreviousDay
                        ' With the analyzer limited to current-trade-date data, previous-day
                        ' inventory contributes nothing.
                        If config.TradeDataType <> AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate Then 'Do not compute theo PL for previous day's inventory if the user has selected the option to only show the Current Tradate Date
                            dblPrevCash = PreviousValueCalculator.GetPreviousCashValue(Me.MarketID)

                            ' Without a previous cash value, for example a market that cannot be
                            ' found or priced, the previous-day result stays 0.
                            If dblPrevCash IsNot Nothing Then
                                ' Example: current cash 12, previous cash 10, rate 1, previous-day
                                ' net 5 gives (12 - 10) * 1 * 5 = 10.
                                dblPrevDayTheoPL = (currentcash - dblPrevCash) * currencyrate * NetPreviousDay
                                dblTheoreticalPL = dblPrevDayTheoPL

                            End If
                        End If

                    Case TheoreticalProfitLossType.CurrentDay
                        Dim blnComputeTheoPL As Boolean = True

                        'If specialized report config is buysell and position type is market/stock then in API there is no distinction between longs and short. A trade could appear as long or short.
                        'For this type of report, do not compute theo PL for curr day's inventory or if the user has selected the option to only show the Previous Tradate Date
                        If config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.Settlement OrElse
                                   config.TradeDataType = AnalyzerFormConfig.TypeOfTradeData.PreviousTradeDate Then
                            blnComputeTheoPL = False
                        End If

                        If blnComputeTheoPL Then
                            ' Each side is measured from its own average. Example: long net 5 at
                            ' average 10 and short net -3 at average 11, with current cash 12 and
                            ' rate 1, give 10 + (-3) = 7.
                            dblCurrentDayShortTheoPL = (currentcash - AvgCashCurrentDayShort) * currencyrate * NetCurrentDayShort
                            dblCurrentDayLongTheoPL = (currentcash - AvgCashCurrentDayLong) * currencyrate * NetCurrentDayLong
                            dblCurrentDayTheoPL = dblCurrentDayShortTheoPL + dblCurrentDayLongTheoPL
                            dblTheoreticalPL = dblCurrentDayTheoPL

                        End If

                    Case TheoreticalProfitLossType.Total
                        ' Each recursive call applies its own config checks, so an excluded part
                        ' simply adds 0.
                        dblPrevDayTheoPL = GetTheoreticalPL(TheoreticalProfitLossType.PreviousDay, currentcash, currencyrate, config)
                        dblCurrentDayTheoPL = GetTheoreticalPL(TheoreticalProfitLossType.CurrentDay, currentcash, currencyrate, config)
                        dblTheoreticalPL = dblCurrentDayTheoPL + dblPrevDayTheoPL

                End Select

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")

            End Try

            Return dblTheoreticalPL

        End Function

        ''' <summary>
        ''' Dumps the main buckets for tracing; the long and short buckets are not included.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("AccountID:{0} MarketID:{1} Net:{2} AvgCash:{3} NetPreviousDay:{4} AvgCashPreviousDay:{5} NetCurrentDay:{6} AvgCashCurrentDay:{7}", Me.AccountID, Me.MarketID, Me.Net, Me.AvgCash, Me.NetPreviousDay, Me.AvgCashPreviousDay, Me.NetCurrentDay, Me.AvgCashCurrentDay)
        End Function

        Public ReadOnly AccountID As String
        Public ReadOnly MarketID As String
        Public ReadOnly UniqueID As String
        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String

        ''' <summary>
        ''' Set False by the first accepted trade and never set back to True afterwards.
        ''' </summary>
        Private mblnIsEmpty As Boolean = True
        Private miNetPreviousDay As Integer
        Private miNetCurrentDay As Integer
        Private miNetCurrentDayShort As Integer
        Private miNetCurrentDayLong As Integer
        Private miNet As Integer

        Private mdblAvgCashPreviousDay As Double
        Private mdblAvgCashCurrentDay As Double
        Private mdblAvgCashCurrentDayShort As Double
        Private mdblAvgCashCurrentDayLong As Double
        Private mdblAvgCash As Double

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return mblnIsEmpty
            End Get
        End Property
        Public ReadOnly Property NetPreviousDay As Integer
            Get
                Return miNetPreviousDay
            End Get
        End Property

        Public ReadOnly Property NetCurrentDay As Integer
            Get
                Return miNetCurrentDay
            End Get
        End Property

        Public ReadOnly Property NetCurrentDayShort As Integer
            Get
                Return miNetCurrentDayShort
            End Get
        End Property

        Public ReadOnly Property NetCurrentDayLong As Integer
            Get
                Return miNetCurrentDayLong
            End Get
        End Property


        Public ReadOnly Property Net As Integer
            Get
                Return miNet
            End Get
        End Property

        Public ReadOnly Property AvgCashPreviousDay As Double
            Get
                Return mdblAvgCashPreviousDay
            End Get
        End Property

        Public ReadOnly Property AvgCashCurrentDay As Double
            Get
                Return mdblAvgCashCurrentDay
            End Get
        End Property

        Public ReadOnly Property AvgCashCurrentDayShort As Double
            Get
                Return mdblAvgCashCurrentDayShort
            End Get
        End Property

        Public ReadOnly Property AvgCashCurrentDayLong As Double
            Get
                Return mdblAvgCashCurrentDayLong
            End Get
        End Property

        Public ReadOnly Property AvgCash As Double
            Get
                Return mdblAvgCash
            End Get
        End Property

        ''' <summary>
        ''' Exposes the dictionary's live values, so a caller enumerating them sees trades added
        ''' later.
        ''' </summary>
        Public ReadOnly Property Trades As IEnumerable(Of TradeInfo)
            Get
                Return moTradeInfoList.Values
            End Get
        End Property


        ''' <summary>
        ''' Settlement mode always reads the previous-day average. Otherwise the trade-data type
        ''' picks current day or previous day, and any other value falls back to the total average.
        ''' GetNet uses the same choice of bucket.
        ''' </summary>
        Public Function GetAvgCash(config As AnalyzerFormConfig) As Double
            Dim dblAvgCash As Double

            If config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.Settlement Then
                dblAvgCash = AvgCashPreviousDay
            Else
                Select Case config.TradeDataType
                    Case AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate
                        dblAvgCash = AvgCashCurrentDay

                    Case AnalyzerFormConfig.TypeOfTradeData.PreviousTradeDate
                        dblAvgCash = AvgCashPreviousDay

                    Case Else
                        dblAvgCash = AvgCash

                End Select
            End If

            Return dblAvgCash

        End Function

        ''' <summary>
        ''' Picks the net volume for the same bucket that GetAvgCash would choose, so the two stay
        ''' consistent for one config.
        ''' </summary>
        Public Function GetNet(config As AnalyzerFormConfig) As Integer
            Dim iNet As Integer

            If config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.Settlement Then
                iNet = NetPreviousDay
            Else
                Select Case config.TradeDataType
                    Case AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate
                        iNet = NetCurrentDay

                    Case AnalyzerFormConfig.TypeOfTradeData.PreviousTradeDate
                        iNet = NetPreviousDay

                    Case Else
                        iNet = Net
                End Select
            End If

            Return iNet

        End Function

        ''' <summary>
        ''' Builds the dictionary key for a position as the upper-cased account, an underscore, then
        ''' the market ID unchanged. For example, account "ab1" and market "M1" give "AB1_M1". An
        ''' exception, such as a Nothing account, gives an empty string.
        ''' </summary>
        Public Shared Function GetUniqueID(ByVal accountid As String, ByVal marketid As String) As String
            Dim strUniqueID As String = ""

            Try
                'Format the UniqueID for the external lookup
                strUniqueID = String.Format("{0}_{1}", accountid.ToUpper, marketid)

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")

            End Try

            Return strUniqueID

        End Function
    End Class

    ''' <summary>
    ''' Values a market at the prior trade date, for comparison with today's cash value. Futures use
    ''' the settlement of their reference market, and options are priced through the previous day's
    ''' volatility model. Any other instrument type, or any failed step, yields Nothing.
    ''' </summary>
    Public Class PreviousValueCalculator

        Public Shared Function GetPreviousCashValue(ByVal marketid As String) As Double?
            ' A failed market lookup returns Nothing, as a missing market does, so callers add no
            ' previous-day value.
            Dim dblPrevCash As Double? = Nothing
            Try
                ' The market is looked up by ID in the host's market data and then passed to the
                ' Market overload.
                dblPrevCash = GetPreviousCashValue(GlobalCore.Host.MarketData.Markets(marketid))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return dblPrevCash
        End Function

        ''' <summary>
        ''' Recursive for options: the underlying's previous value is computed by this same method,
        ''' so an option on a future is priced off that future's settlement.
        ''' </summary>
        Public Shared Function GetPreviousCashValue(ByVal market As Market) As Double?
            Dim dblPrevCash As Double? = Nothing

            Try
                If market Is Nothing = False Then
                    Select Case OptionsMath.Util.Modeling.GetFutureOption(market.ContractType)
                        Case OptionsMath.FutureOptionType.Future
                            Dim markettmp As ReferenceMarket
                            markettmp = market.Reference
                            Dim mslst As MarketSettlement = markettmp.GetSettlement
                            ' A settlement without a price leaves the result as Nothing.
                            If mslst.Price IsNot Nothing Then
                                dblPrevCash = Price.ToCash(markettmp.Reference, markettmp.GetSettlement.Price)
                            End If

                        Case OptionsMath.FutureOptionType.Option
                            Dim marktmp As Market = market.Underlying
                            If Not marktmp Is Nothing Then
                                Dim ct As OptionsMath.CallPutType = OptionsMath.Util.Modeling.GetCallPut(market.ContractType)
                                Dim undprevcsh As Double? = GetPreviousCashValue(marktmp)
                                Dim strprice As Double? = Price.ToCash(marktmp, market.StrikePrice)
                                Dim prevseries As ModelSeriesBase = Nothing

                                ' Three things are needed before pricing: the strike in cash, a
                                ' previous value for the underlying, and the contract's
                                ' previous-day analyzer series. Missing any of them returns
                                ' Nothing.
                                If strprice IsNot Nothing AndAlso Not undprevcsh Is Nothing AndAlso market.Contract.AnalyzerSeriesPriorTradeDate.TryGetPreviousDay(prevseries) Then
                                    Dim prevp As VolatilityProfileBase = Nothing
                                    ' The volatility profile is chosen by the option's expiry
                                    ' within the previous-day series.
                                    If prevseries.TryGetProfile(market.ExpiryDate, prevp) Then
                                        ' Volatility is read off the previous-day profile at this
                                        ' strike and the underlying's previous value. It is then
                                        ' fed into that profile's model to get the option's cash
                                        ' value.
                                        Dim vol As Double = prevp.VolCalc.GetVolatility(strprice, undprevcsh)
                                        Dim optrslt As Nullable(Of Double) = prevp.Model.GetValue(ModelOutputType.CashValue, ct, undprevcsh, strprice, vol, True)
                                        If optrslt.HasValue Then
                                            dblPrevCash = optrslt.Value
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return dblPrevCash
        End Function
    End Class

End Namespace

Namespace Portfolio.Reports
    ''' <summary>
    ''' Report row for an account listed under the "Accounts" group with the "Account mode not
    ''' supported" subgroup. Both header texts are resource lookups keyed by those English strings.
    ''' </summary>
    Class AccountExclusionRow
        Inherits ExclusionRow

        Public ReadOnly AccountInfo As AccountInfo

        Public Overrides ReadOnly Property GroupHeader1 As String
            Get
                ' Looked up against this row's runtime type, so a derived type resolves its own
                ' resources.
                Return ResourceManager.GetResourceString(Me.GetType(), "Accounts")
            End Get
        End Property

        Public Overrides ReadOnly Property GroupHeader2 As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Account mode not supported")
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' The account number is read from AccountInfo, so the row must have been built with a
            ' non-Nothing account.
            Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2},  AccountNumber = {3}", Me.UpdateID, Me.GroupID, Me.GroupID2, Me.AccountInfo.AccountNumber)
        End Function

        Public Sub New(ByVal poAccountInfo As AccountInfo)
            ' The base row is built from a RecordSupported made from the account alone, with an
            ' empty first identifier and the account number as the second.
            MyBase.New(RecordSupported.CreateRecordSupported(poAccountInfo, Nothing), "", poAccountInfo.AccountNumber)
            Me.AccountInfo = poAccountInfo
        End Sub
    End Class

End Namespace
