Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports

    ''' <summary>
    ''' The data a report run joins: one NetPositionInfo per account and market, the markets and
    ''' their underlyings, the accounts and the fills. A position's inventory from before the trade
    ''' date is one previous-day fill at its average overnight price; today's fills come from its
    ''' orders.
    ''' </summary>
    Friend Class ReportData

        ''' <summary>
        ''' Only AddAccount fills these lists, and they grow across accounts. Markets and UndMarkets
        ''' hold one entry per ID because AddAccount seeds its ID sets from them before each
        ''' account.
        ''' </summary>
        Public ReadOnly NetPos As New List(Of NetPositionInfo)
        Public ReadOnly Markets As New List(Of MarketInfo)
        Public ReadOnly UndMarkets As New List(Of UndMarketInfo)
        Public ReadOnly Accounts As New List(Of AccountInfo)
        Public ReadOnly Trades As New List(Of TradeInfo)

        ''' <summary>
        ''' Each read returns a new instance, so a caller that adds to its lists never changes
        ''' another caller's Empty.
        ''' </summary>
        Public Shared ReadOnly Property Empty As ReportData
            Get
                Return New ReportData()
            End Get
        End Property

        ''' <summary>The positions of one account, or of every account when account is Nothing.</summary>
        Public Shared Function Load(ByVal account As Account, ByVal config As AnalyzerFormConfig) As ReportData
            ' The catch only traces, so accounts added before an exception stay in the returned
            ' data.
            Dim data As New ReportData()
            Try
                ' With no core or host, the result is the empty data and not an error.
                If GlobalCore Is Nothing OrElse GlobalCore.Host Is Nothing Then Return data
                Dim accounts As IEnumerable(Of Account)
                If account IsNot Nothing Then
                    accounts = New Account() {account}
                Else
                    ' ToList reads the host's account collection once, before any account is
                    ' added.
                    accounts = GlobalCore.Host.AccountData.Accounts.ToList()
                End If
                For Each a As Account In accounts
                    data.AddAccount(a)
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return data
        End Function

        Private Sub AddAccount(ByVal account As Account)
            Dim accountinfo As New AccountInfo(account)
            Accounts.Add(accountinfo)
            ' These sets start from the IDs earlier accounts already added, so a market or
            ' underlying held by several accounts enters Markets and UndMarkets only once.
            Dim marketids As New HashSet(Of String)(Markets.Select(Function(m) m.MarketID))
            Dim undids As New HashSet(Of String)(UndMarkets.Select(Function(u) u.uMarketID))

            For Each position As Position In account.Positions
                Dim market As Market = position.Market
                If market Is Nothing Then Continue For
                Dim npi As NetPositionInfo = Nothing
                ' A position for which no NetPositionInfo can be created is skipped, and none of
                ' its fills are recorded.
                If Not NetPositionInfo.TryCreateNetPositionInfo(accountinfo.AccountID, market.Contract.ExchangeID, market.Contract.ContractID, market.MarketID, npi) Then Continue For

                ' The overnight fill takes sequence 0 and each current-day fill takes the next
                ' number, so fills are numbered 0, 1, 2, ... in reading order. Without an
                ' overnight fill, numbering starts at 1.
                Dim sequence As Integer = 0
                ' Inventory carried in from before the trade date.
                If position.OvernightPosition <> 0 AndAlso position.Display.AverageOvernightPrice.HasValue Then
                    ' The sign of the overnight position picks the side and its absolute size is
                    ' the volume, so -3 becomes a Sell of 3. Its trade date is the day before the
                    ' contract's trade date, and the trade date itself goes where a fill passes
                    ' its time.
                    Dim overnight As New TradeInfo("Overnight", accountinfo.AccountID, market.MarketID,
                                                   If(position.OvernightPosition > 0, BuySell.Buy, BuySell.Sell), Math.Abs(position.OvernightPosition),
                                                   Price.ToCash(market, position.Display.AverageOvernightPrice.Value), InventoryType.PreviousTradeDate,
                                                   market.Contract.GetTradeDate().AddDays(-1), market.Contract.GetTradeDate(), sequence)
                    npi.Add(overnight)
                    Trades.Add(overnight)
                End If
                ' Today's fills.
                For Each order As Order In position.Orders
                    If order.Trades Is Nothing Then Continue For
                    For Each trade As Trade In order.Trades.Trades
                        ' Fills from earlier days are skipped because earlier inventory is already
                        ' counted in the overnight fill.
                        If Not trade.IsCurrentDayTrade Then Continue For
                        sequence += 1
                        Dim fill As New TradeInfo(trade.TradeID, accountinfo.AccountID, market.MarketID, order.BuySell, trade.Volume,
                                                  Price.ToCash(market, trade.Price), InventoryType.CurrentTradeDate, trade.TradeDate, trade.Time, sequence)
                        npi.Add(fill)
                        Trades.Add(fill)
                    Next
                Next
                ' When npi reports empty after its fills, the position adds no NetPos entry and
                ' does not register its market.
                If npi.IsEmpty Then Continue For
                NetPos.Add(npi)

                ' HashSet.Add returns False for an ID already seen. So only the first kept
                ' position of a market adds its MarketInfo, and each underlying ID adds one
                ' UndMarketInfo taken from the host's market data.
                If marketids.Add(market.MarketID) Then
                    Dim marketinfo As New MarketInfo(market)
                    Markets.Add(marketinfo)
                    If Not String.IsNullOrEmpty(marketinfo.UndMarketID) AndAlso undids.Add(marketinfo.UndMarketID) Then
                        UndMarkets.Add(New UndMarketInfo(GlobalCore.Host.MarketData.Markets(marketinfo.UndMarketID)))
                    End If
                End If
            Next
        End Sub

        ''' <summary>Counts for the slow-run traces.</summary>
        Public Function Stats() As String
            ' The counts are of the lists as they stand, so they reflect only accounts that loaded
            ' before any exception in Load.
            Return String.Format("Accounts:{0} Positions:{1} Markets:{2} Underlyings:{3} Trades:{4}", Accounts.Count, NetPos.Count, Markets.Count, UndMarkets.Count, Trades.Count)
        End Function
    End Class

End Namespace
