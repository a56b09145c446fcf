' Finds which market of a futures contract a continuation chart should show, and reports it
' through one of two callbacks the caller supplies. GetContinuationMarket stores the contract, the
' chart properties and the callbacks in fields. For expiration-based charts it waits for the
' contract's market list; for volume-based charts it asks the contract for its active market. The
' list handler walks the sorted markets and picks one by enabled months, forward offset and
' rollover threshold. The active-market handler retries on earlier trade dates until it gets a
' market or has gone more than 15 days back. A pending flag limits the object to one request at a
' time.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart

Public Class MarketContinuation
  ''' <summary>
  ''' Set while a lookup is in progress. GetContinuationMarket ignores new calls, including the
  ''' callbacks passed with them, until a handler or an invalid-input branch clears this flag.
  ''' </summary>
  Private mblnRequestPending As Boolean = False
  Private moMarketList As MarketList
  ''' <summary>
  ''' Stops the market list from being processed twice. The handler can be called directly when the
  ''' list is already complete, and the list's event can also raise it.
  ''' </summary>
  Private mblnHandledMarketListComplete As Boolean = False
  Private moContract As Contract
  Private moContinuationChartProperties As ContinuationChartProperties

  ''' <summary>
  ''' Callbacks stored for the current request. The found callback receives the chosen market; the
  ''' not-found callback receives the original contract. Both also receive the same chart
  ''' properties.
  ''' </summary>
  Private mactionMarketFound As Action(Of Market, ContinuationChartProperties)
  Private mactionMarketNotFound As Action(Of Contract, ContinuationChartProperties)

  ''' <summary>
  ''' Get the contract market to be charted.
  ''' </summary>
  ''' <param name="contract"></param>
  ''' <param name="continuationquoteboardproperties"></param>
  ''' <param name="marketfound"></param>
  ''' <param name="marketnotfound"></param>
  ''' <remarks></remarks>
  Public Sub GetContinuationMarket(ByVal contract As Contract, ByVal continuationquoteboardproperties As ContinuationChartProperties, ByVal marketfound As Action(Of Market, ContinuationChartProperties), ByVal marketnotfound As Action(Of Contract, ContinuationChartProperties))
    If Not mblnRequestPending Then
      mblnRequestPending = True
      mactionMarketFound = marketfound
      mactionMarketNotFound = marketnotfound
      '
      moContract = contract
      moContinuationChartProperties = continuationquoteboardproperties

      '
      If moContract IsNot Nothing AndAlso moContinuationChartProperties IsNot Nothing AndAlso mactionMarketFound IsNot Nothing Then

        If moContinuationChartProperties.ContinuationType = ContinuationType.ExpirationBased Then

          mblnHandledMarketListComplete = False
          moMarketList = contract.Markets
          ' The handler is attached before Complete is checked, so a list that finishes in between
          ' still reports. If the list is already complete, the handler is called directly and the
          ' guard flag prevents a second pass.
          AddHandler moMarketList.MarketListComplete, AddressOf moMarketList_MarketListComplete
          If moMarketList.Complete Then
            moMarketList_MarketListComplete(moMarketList)
          End If

        ElseIf moContinuationChartProperties.ContinuationType = ContinuationType.VolumeBased Then
          ' The volume-based lookup starts from the contract's current trade date.
          ' ActiveMarketRequest_ChartDataComplete steps back from that date whenever a request
          ' fails.
          moContract.BeginRequestActiveMarket(moContract.GetTradeDate, AddressOf ActiveMarketRequest_ChartDataComplete)
        Else
          ' Any other continuation type invokes neither callback and just frees the object for the
          ' next request.
          mblnRequestPending = False
        End If

      Else
        ' A missing contract, missing properties or a missing found-callback also ends the request
        ' without invoking either callback.
        mblnRequestPending = False
      End If

    End If

  End Sub

  ''' <summary>
  ''' Markets are loaded...find the next market based on the quoteboard continuation settings
  '''   available Months: December, March, June, September
  ''' </summary>
  ''' <param name="poMarketList"></param>
  ''' <remarks></remarks>
  Private Sub moMarketList_MarketListComplete(poMarketList As MarketList)
    Try
      '
      'we have everything...we are done
      RemoveHandler moMarketList.MarketListComplete, AddressOf moMarketList_MarketListComplete
      '
      Dim iblnMarketsFound As Boolean = False
      '
      If Not mblnHandledMarketListComplete Then
        mblnHandledMarketListComplete = True
        '
        Dim ldtTradeDate As Date = moContract.GetTradeDate
        '
        If moContract IsNot Nothing AndAlso moContinuationChartProperties IsNot Nothing AndAlso mactionMarketFound IsNot Nothing Then

          If moContinuationChartProperties.ContinuationType = ContinuationType.ExpirationBased Then

            ' Markets whose delist date is on or before one day before the host's remote time are
            ' skipped.
            Dim ldtBackwardsLimit As Date = GlobalCore.Host.RemoteTime().AddDays(-1)
            ' Counts the qualifying outrights that were passed over. A market in an enabled month
            ' is accepted only once this count reaches ForwardMonths. The count also rises for
            ' outrights whose month is not enabled.
            Dim iCurrentForwardMonths As Integer = 0


            Dim oPreliminaryMarket As Market = Nothing
            ' Stays unset until the rollover test runs once, on the first candidate that passes
            ' the forward check. True means the nearby market is too close to its last trading
            ' date, so that candidate is skipped.
            Dim blnPrelimMarketSearched As Nullable(Of Boolean) = Nothing

            '
            'check for markets
            For Each o As Market In moContract.Markets.Sorted
              If o IsNot Nothing AndAlso o.Enabled AndAlso o.DelistDate > ldtBackwardsLimit Then
                '
                'weed out the spurious contract markets
                If o.ContractType = ContractType.FUTURE AndAlso o.StrategyType = StrategyType.Outright Then
                  '
                  'start with preliminary market
                  If oPreliminaryMarket Is Nothing Then
                    ' The first qualifying outright in sorted order acts as the nearby market for
                    ' the rollover test, whether or not its month is enabled.
                    oPreliminaryMarket = o
                  End If

                  'evaluate
                  Dim ldtMatDate As Date = o.GetExpiryDate
                  Dim oFoundMarket As Market = Nothing
                  '
                  Select Case True
                    ' Select Case True takes the first case whose condition holds. The month's
                    ' flag must be set in ContractMonths, and the expiry date must fall in that
                    ' month.
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.January) = ContractMonths.January AndAlso ldtMatDate.Month = 1
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.February) = ContractMonths.February AndAlso ldtMatDate.Month = 2
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.March) = ContractMonths.March AndAlso ldtMatDate.Month = 3
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.April) = ContractMonths.April AndAlso ldtMatDate.Month = 4
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.May) = ContractMonths.May AndAlso ldtMatDate.Month = 5
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.June) = ContractMonths.June AndAlso ldtMatDate.Month = 6
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.July) = ContractMonths.July AndAlso ldtMatDate.Month = 7
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.August) = ContractMonths.August AndAlso ldtMatDate.Month = 8
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.September) = ContractMonths.September AndAlso ldtMatDate.Month = 9
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.October) = ContractMonths.October AndAlso ldtMatDate.Month = 10
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.November) = ContractMonths.November AndAlso ldtMatDate.Month = 11
                      oFoundMarket = o
                    Case (moContinuationChartProperties.ContractMonths And ContractMonths.December) = ContractMonths.December AndAlso ldtMatDate.Month = 12
                      oFoundMarket = o
                  End Select
                  '
                  'check the market
                  If oFoundMarket IsNot Nothing AndAlso iCurrentForwardMonths >= moContinuationChartProperties.ForwardMonths Then
                    '
                    If Not blnPrelimMarketSearched.HasValue Then
                      'check rollover of nearby market...can use the first market because the markets are sorted
                      If ldtTradeDate.AddDays(moContinuationChartProperties.RolloverThreshold) > oPreliminaryMarket.LastTradingDate Then
                        ' Example: trade date March 10, RolloverThreshold 7, nearby last trading
                        ' date March 15. March 17 is later than March 15, so rollover applies and
                        ' the March candidate is skipped. The counter then rises and the flag is
                        ' reset below, so with ForwardMonths 0 the June market is chosen next.
                        blnPrelimMarketSearched = True
                      Else
                        blnPrelimMarketSearched = False
                      End If
                    End If
                    '
                    'check the search
                    If Not blnPrelimMarketSearched Then
                      'set the return value
                      iblnMarketsFound = True
                      '
                      'this is the market
                      mactionMarketFound.Invoke(oFoundMarket, moContinuationChartProperties)
                      ' The first accepted market ends the search; later markets are not examined.
                      Exit For
                    Else
                      iCurrentForwardMonths += 1
                    End If
                  Else
                    'when the iCurrentForwardMonths < moContinuationChartProperties.ForwardMonths
                    iCurrentForwardMonths += 1
                  End If
                  '
                  'reset the preliminary market...this is the last step in the for loop
                  If blnPrelimMarketSearched Then
                    ' The flag is reset to False while HasValue stays true. As a result the
                    ' rollover test never runs again, and the next candidate that passes the
                    ' forward check is accepted.
                    blnPrelimMarketSearched = False
                  End If
                  '
                End If
                '
              End If
            Next
            '
          End If
          '
        End If
        '
        If Not iblnMarketsFound Then
          ' Reached when the loop ends without accepting a market, including when no outright
          ' qualified at all.
          If moContract IsNot Nothing AndAlso moContinuationChartProperties IsNot Nothing AndAlso mactionMarketNotFound IsNot Nothing Then
            'no markets were found
            mactionMarketNotFound.Invoke(moContract, moContinuationChartProperties)
          End If
        End If

      End If

      'done with the request
      mblnRequestPending = False

    Catch ex As Exception
      ' Clearing the flag here lets the object take a new request even though neither callback
      ' ran.
      mblnRequestPending = False
      modTrace.TraceException(TraceLevel.Error, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Volume and open interest data is loaded...go back through the data to find the most active market
  ''' </summary>
  ''' <param name="req"></param>
  ''' <remarks></remarks>
  Private Sub ActiveMarketRequest_ChartDataComplete(ByVal req As ActiveMarketRequest)
    Try
      '
      If req.Status = ChartDataRequestStatus.Failed Then
        Trace.WriteLine("MarketContinuation.ActiveMarketRequest_ChartDataComplete [{0}], Active market request failed.")
      End If
      '
      If req.Status = ChartDataRequestStatus.Failed OrElse req.Market Is Nothing Then
        '
        'configure the date to reload
        Dim dtDate As Date = req.TradeDate.AddDays(-1)
        ' Steps back until a date maps to itself as a trade date. Dates that the contract maps to
        ' some other trade date are passed over before the next request.
        Do Until moContract.TradeDate.GetTradeDate(dtDate) = dtDate
          dtDate = dtDate.AddDays(-1)
        Loop
        '
        'make sure we don't try and go too far back without making the data request
        Dim diff As TimeSpan = moContract.GetTradeDate.Subtract(dtDate)
        ' Gives up once the retry date is more than 15 days before the current trade date. Each
        ' failed attempt moves back at least one day, so the retries always come to an end.
        If diff.TotalDays > 15 Then
          Trace.WriteLine("MarketContinuation.ActiveMarketRequest_ChartDataComplete(), [{0}], Failed to initialize contract market... unable to determine the current active market.", moContract.Display.Description(True))

          Try
            mblnRequestPending = False
            If mactionMarketNotFound IsNot Nothing Then

              'no markets were found
              mactionMarketNotFound.Invoke(moContract, moContinuationChartProperties)

            End If
          Catch ex As Exception
            Tracing.ErrorTrace("MarketContinuation.ActiveMarketRequest_ChartDataComplete(), [{0}], MarketReady event handler raised and unhandled exception: {1}", moContract.Display.Description(True), ex)
          End Try

        Else
          '
          'get the model to load data
          moContract.BeginRequestActiveMarket(dtDate, AddressOf ActiveMarketRequest_ChartDataComplete)
        End If
        '

      Else
        '
        'get the market
        If mactionMarketFound IsNot Nothing Then
          ' The pending flag is cleared before the callback is invoked, so the callback itself can
          ' start a new GetContinuationMarket request.
          mblnRequestPending = False
          mactionMarketFound.Invoke(req.Market, moContinuationChartProperties)
        End If
        '
      End If
      '
    Catch ex As Exception
      modTrace.TraceException(TraceLevel.Error, ex)
    End Try
  End Sub

End Class
