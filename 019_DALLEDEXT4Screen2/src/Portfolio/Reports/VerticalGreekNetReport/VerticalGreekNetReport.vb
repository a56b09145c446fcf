Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Reports.VerticalGreekNetReport

    ''' <summary>
    ''' Net greeks at the applied futures price, one grid row per level: the portfolio, each
    ''' underlying contract, each underlying month and each futures or options month under it.
    ''' Row data: 0 the group row, 1 UpdateID, 2 sort key, 3 description, 4 greeks.
    ''' </summary>
    Friend Class VerticalGreekNetReport
        Inherits ReportBase

        ''' <summary>
        ''' The two arrays run in parallel by index, 14 entries each, and must keep the same order.
        ''' GreekCaptions holds resource keys that OnInitGrid looks up, not final text.
        ''' </summary>
        Private Shared ReadOnly GreekColumns As String() = {"PriorDayInvTheoPL", "TodaysInvTheoPL", "TheoPL", "NetEquity", "NetDelta", "NetExpiryDelta", "NetVega",
                                                           "NetGamma", "NetTheta", "NetOEV", "NetOEG", "NetOET", "NetDeltaVol", "NetVegaVol"}
        Private Shared ReadOnly GreekCaptions As String() = {"Theo P&L: Previous Inventory", "Theo P&L: Today's Trades", "Theo P&L", "Net Equity", "Net Delta", "Net Expiry Delta",
                                                            "Net Vega$", "Net Gamma", "Net Theta$", "Net OEV", "Net OEG", "Net OET", "Net DeltaVol", "Net VegaVol"}

        ''' <summary>
        ''' Always asks for underlying subscriptions whatever the view, because the greeks are
        ''' priced off the underlying markets.
        ''' </summary>
        Public Overrides Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
            required = True
        End Sub

        ''' <summary>
        ''' With no view every column is shown. A name not listed here is shown too.
        ''' </summary>
        Private Function IsColumnVisible(ByVal view As Config.ViewConfig, ByVal name As String) As Boolean
            If view Is Nothing Then Return True
            Select Case name
                Case "PriorDayInvTheoPL" : Return view.ShowAIVGNPriorDayInvTheoPL
                Case "TodaysInvTheoPL" : Return view.ShowAIVGNTodaysInvTheoPL
                Case "TheoPL" : Return view.ShowAIVGNTheoPL
                Case "NetEquity" : Return view.ShowAIVGNNetEquity
                Case "NetDelta" : Return view.ShowAcctInvStrikeNetDelta
                Case "NetExpiryDelta" : Return view.ShowAcctInvStrikeNetExpiryDelta
                Case "NetVega" : Return view.ShowAcctInvStrikeNetVegaDollars
                Case "NetGamma" : Return view.ShowAcctInvStrikeNetGamma
                Case "NetTheta" : Return view.ShowAcctInvStrikeNetThetaDollars
                Case "NetOEV" : Return view.ShowAcctInvStrikeNetOEV
                Case "NetOEG" : Return view.ShowAcctInvStrikeNetOEG
                Case "NetOET" : Return view.ShowAcctInvStrikeNetOET
                Case "NetDeltaVol" : Return view.ShowAcctInvStrikeNetDeltaVol
                Case "NetVegaVol" : Return view.ShowAcctInvStrikeNetVegaVolDollars
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Sets up the grid columns and their sort order.
        ''' </summary>
        Public Overrides Sub OnInitGrid()
            Grid.BeginUpdate()
            Try
                Dim view As Config.ViewConfig = SharedSettingsHost.Instance.PortfolioViews.GetView(Config.ViewID)
                Dim cols As New List(Of GridColumn)
                ' UpdateID, SortID and the description sit at row data indexes 1, 2 and 3. Every
                ' greek column uses index 4, the same GreekResults object, and
                ' OnGridCustomFormatCellDisplayText picks its text by column name.
                cols.Add(New GridColumn("UpdateID", "UpdateID", 1, FormatType.Text, "", False, 0))
                Dim sortid As New GridColumn("SortID", "SortID", 2, FormatType.Text, "", False, 0)
                cols.Add(sortid)
                Dim description As New GridColumn("Description", ResourceManager.GetResourceString(Me.GetType(), "Net"), 3, FormatType.Text, "", True, 220)
                description.FixedLocation = ColumnFixedLocation.Left
                cols.Add(description)
                For i As Integer = 0 To GreekColumns.Length - 1
                    Dim caption As String = ResourceManager.GetResourceString(Me.GetType(), GreekCaptions(i))
                    ' With ApplyWeight on, "W " goes before the Net greek captions, except
                    ' NetEquity. The theo P&L captions keep their text because their names do not
                    ' start with "Net".
                    If Config.ApplyWeight AndAlso GreekColumns(i).StartsWith("Net") AndAlso GreekColumns(i) <> "NetEquity" Then caption = "W " & caption
                    Dim col As New GridColumn(GreekColumns(i), caption, 4, FormatType.Text, "", IsColumnVisible(view, GreekColumns(i)), 80)
                    col.Style.TextAlignment = TextAlignment.MiddleRight
                    cols.Add(col)
                Next
                Grid.AddColumns(cols.ToArray())
                ' Rows sort ascending by the SortID string. The portfolio's "0" comes first, and
                ' each child's key starts with its parent's key, so it sorts right after the
                ' parent.
                Grid.SortColumn(sortid, SortDirection.Ascending, False)
                ' Sets data index 1, the UpdateID, as the grid's find index.
                Grid.SetFindDataIndex(1)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' EndUpdate runs in Finally, so the grid leaves update mode even when building the
                ' columns fails.
                Grid.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Builds rows in four levels: portfolio, contract, underlying month, then futures or
        ''' options month. Each level sums the GreekResults of the supported net positions below it.
        ''' </summary>
        Public Overrides Sub OnGetRowData(ByRef reportrowdata As List(Of Object()), ByRef reportrowdataex As IEnumerable(Of ExclusionRow))
            Try
                If Grid Is Nothing OrElse IsDisposed Then Return
                ' These are inner joins, so a net position without a matching market, underlying
                ' market or account is dropped without an exclusion row. Greeks are computed once
                ' for each net position.
                Dim rows = (From n In D.NetPos
                            Join m In D.Markets On n.MarketID Equals m.MarketID
                            Join u In D.UndMarkets On m.UndMarketID Equals u.uMarketID
                            Join a In D.Accounts On n.AccountID Equals a.AccountID
                            Select Market = m, Und = u, Greeks = GreekResults.CreateGreekResults(m, u, n, Config),
                                   Support = RecordSupported.CreateRecordSupported(a, m)).ToList()

                ' Distinct relies on ExclusionRow equality to merge repeated exclusions.
                reportrowdataex = rows.Where(Function(r) r.Support.IsNotSupported).
                                       Select(Function(r) CType(New MarketExclusionRow(r.Market, r.Und, r.Support, ""), ExclusionRow)).Distinct().ToList()
                Dim supported = rows.Where(Function(r) Not r.Support.IsNotSupported).ToList()
                ' With no supported positions no rows are added, but the exclusions are still
                ' reported.
                If supported.Count = 0 Then Return

                ' Each sum starts from an empty GreekResults of type NONE and adds each position's
                ' greeks in turn.
                Dim sumgreeks = Function(items As IEnumerable(Of GreekResults)) items.Aggregate(New GreekResults(OptionsMath.FutureOptionType.NONE), Function(total, g) GreekResults.Sum(total, g))

                ' The portfolio row takes Support from the first supported position and uses "0"
                ' as its sort key.
                Dim net As New PortfolioGroupRow(sumgreeks(supported.Select(Function(r) r.Greeks)), supported(0).Support)
                reportrowdata.Add(New Object() {net, net.UpdateID, "0", ResourceManager.GetResourceString(Me.GetType(), "Portfolio"), net.Greeks})

                For Each c In supported.GroupBy(Function(r) New With {Key r.Und.uExchangeID, Key r.Und.uContractID, Key r.Und.uStrategyType})
                    Dim cfirst = c.First()
                    ' Exchange X, contract Y and strategy S give "1_X_Y_S". The parent key is
                    ' reused as the prefix of every child key.
                    Dim ckey As String = String.Format("1_{0}_{1}_{2}", c.Key.uExchangeID, c.Key.uContractID, c.Key.uStrategyType)
                    Dim contract As New ContractGroupRow(c.Key.uExchangeID, c.Key.uContractID, cfirst.Und.uContractDescription, c.Key.uStrategyType,
                                                         sumgreeks(c.Select(Function(r) r.Greeks)), cfirst.Support)
                    reportrowdata.Add(New Object() {contract, contract.UpdateID, ckey, String.Format("{0} ({1})", contract.UndContractDescription, contract.UndContractID), contract.Greeks})

                    For Each cm In c.GroupBy(Function(r) r.Und)
                        Dim u As UndMarketInfo = cm.Key
                        ' The expiry is padded to eight digits so that string order follows
                        ' numeric order; for example, 315 becomes "00000315". The market ID keeps
                        ' two underlying months with the same expiry apart.
                        Dim cmkey As String = String.Format("{0}_1_{1:00000000}_{2}", ckey, u.uExpiry, u.uMarketID)
                        Dim contractmonth As New ContractMonthGroupRow(u.uExchangeID, u.uContractID, u.uContractDescription, u.uStrategyType, u.uDescription, u.uExpiry,
                                                                       sumgreeks(cm.Select(Function(r) r.Greeks)), cm.First().Support)
                        reportrowdata.Add(New Object() {contractmonth, contractmonth.UpdateID, cmkey, "   " & u.uDescription, contractmonth.Greeks})

                        ' FutureOption is part of the key, so futures and options sharing a
                        ' contract and expiry still form separate rows.
                        For Each mm In cm.GroupBy(Function(r) New With {Key r.Market.ExchangeID, Key r.Market.ContractID, Key r.Market.Expiry, Key r.Market.FutureOption})
                            Dim mfirst = mm.First()
                            ' Days to expiry come from the first market in the group.
                            Dim dte As Double? = GetMarketDTE(mfirst.Market.Market, Config)
                            Dim month As New MonthGroupRow(mm.Key.ExchangeID, mm.Key.ContractID, mm.Key.FutureOption, mm.Key.Expiry, u.uExchangeID, u.uContractID,
                                                           u.uContractDescription, u.uStrategyType, u.uDescription, u.uExpiry, dte,
                                                           sumgreeks(mm.Select(Function(r) r.Greeks)), mfirst.Support)
                            Dim fo As String = ResourceManager.GetResourceString(Me.GetType(), If(mm.Key.FutureOption = OptionsMath.FutureOptionType.Future, "Fut", "Opt"))
                            ' The "_2_" part and the FutureOption integer come before the padded
                            ' expiry. Within an underlying month, rows therefore sort by that enum
                            ' value first and then by expiry. Descriptions are indented by 0, 3 or
                            ' 6 spaces to show the level.
                            reportrowdata.Add(New Object() {month, month.UpdateID, String.Format("{0}_2_{1}_{2:00000000}_{3}", cmkey, CInt(mm.Key.FutureOption), mm.Key.Expiry, mm.Key.ContractID),
                                                            String.Format("      {0} - {1} {2}", fo, mfirst.Market.ContractDescription, GetExpiryDateDisplay(mm.Key.Expiry)), month.Greeks})
                        Next
                    Next
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub OnGridCustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs)
            Try
                ' Only the greek columns, all at data index 4, get custom text; the other columns
                ' keep their default display.
                If e.Column.DataIndex <> 4 Then Return
                Dim greeks As GreekResults = TryCast(e.Row.RowData(4), GreekResults)
                Dim value As String = ""
                If greeks IsNot Nothing AndAlso greeks.TryGetValueDisplay(e.Column.Name, value) Then
                    e.FormattedValue = value
                Else
                    ' Rows without greeks, and fields the greeks cannot display, show blank.
                    e.FormattedValue = ""
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Contract rows bold, the portfolio row in the notice style.</summary>
        Public Overrides Sub OnGridCustomRowStyle(ByVal sender As Object, ByVal e As CustomRowStyleEventArgs)
            Try
                Dim row As Object = e.Row.RowData(0)
                ' This is tested first, so contract-month rows keep the default style; futures and
                ' options month rows also fall through unstyled.
                If TypeOf row Is ContractMonthGroupRow Then Return
                If TypeOf row Is ContractGroupRow Then
                    e.Style.FontStyle = FontStyle.Bold
                ElseIf TypeOf row Is PortfolioGroupRow Then
                    e.Style.FontStyle = FontStyle.Bold
                    e.Style.BackColor = Theme.Instance.Styles.NoticeDisplay.BackColor
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Gives other windows the IDs of the row under the cursor. Contract-window market IDs come
        ''' only from month rows and underlying IDs only from contract rows. Model builder and
        ''' solver IDs come only from option month rows.
        ''' </summary>
        Public Overrides Function TryGetHitTestValue(Of T)(ByVal row As GridRow, ByVal col As GridColumn, ByVal name As String, ByRef value As T) As Boolean
            Try
                If row Is Nothing Then Return False
                Dim result As Object = Nothing
                Dim month As MonthGroupRow = TryCast(row.RowData(0), MonthGroupRow)
                Dim contract As ContractGroupRow = TryCast(row.RowData(0), ContractGroupRow)
                Select Case name
                    Case "GreekResults" : result = row.RowData(4)
                    Case "ExchangeID_ContractWindow" : If month IsNot Nothing Then result = month.ExchangeID
                    Case "ContractID_ContractWindow" : If month IsNot Nothing Then result = month.ContractID
                    Case "UndExchangeID_ContractWindow" : If contract IsNot Nothing Then result = contract.UndExchangeID
                    Case "UndContractID_ContractWindow" : If contract IsNot Nothing Then result = contract.UndContractID
                    Case "ExchangeID_ModelBuilder", "ExchangeID_Solver" : If month IsNot Nothing AndAlso month.FutureOption = OptionsMath.FutureOptionType.Option Then result = month.ExchangeID
                    Case "ContractID_ModelBuilder", "ContractID_Solver" : If month IsNot Nothing AndAlso month.FutureOption = OptionsMath.FutureOptionType.Option Then result = month.ContractID
                    Case "Expiry_ModelBuilder" : If month IsNot Nothing AndAlso month.FutureOption = OptionsMath.FutureOptionType.Option Then result = month.Expiry
                End Select
                ' The value is returned only when it is set and of type T. For example, asking for
                ' an Integer where the ID is a String returns False.
                If result IsNot Nothing AndAlso TypeOf result Is T Then
                    value = DirectCast(result, T)
                    Return True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function
    End Class

End Namespace
