Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Reports.AccountNetReport

    ''' <summary>
    ''' One row per account (every account, not the one in the combo): theo P&amp;L, net greeks, the
    ''' worst shock impact against the account's risk number, and the position equity change at
    ''' each slide step. Row data: 0 the AccountRow, 1 UpdateID (the account ID).
    ''' </summary>
    Friend Class AccountNetReport
        Inherits ReportBase

        Public Overrides ReadOnly Property AccountSpecific As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
            required = True
        End Sub

        Public Overrides Sub OnInitGrid()
            ' Every column is added inside BeginUpdate/EndUpdate, and the Finally makes sure
            ' EndUpdate still runs when a failure is only traced, so the grid is never left
            ' mid-update.
            Grid.BeginUpdate()
            Try
                Dim view As Config.ViewConfig = SharedSettingsHost.Instance.PortfolioViews.GetView(Config.ViewID)
                ' With no saved view for Config.ViewID, every optional column is shown; otherwise
                ' the view's ShowMA flag for that column decides its visibility.
                Dim show = Function(flag As Func(Of Config.ViewConfig, Boolean)) view Is Nothing OrElse flag(view)
                Dim cols As New List(Of GridColumn)
                ' The data index 1 points this column at element 1 of each row's data, the account
                ' ID, which is the same index later given to SetFindDataIndex; it stays hidden
                ' with zero width.
                cols.Add(New GridColumn("UpdateID", "UpdateID", 1, FormatType.Text, "", False, 0))
                Dim number As New GridColumn("AccountNumber", ResourceManager.GetResourceString(Me.GetType(), "Account"), 0, FormatType.Text, "", True, 90)
                ' The account number is always visible and pinned left, so it stays on screen
                ' while the slide columns scroll horizontally.
                number.FixedLocation = ColumnFixedLocation.Left
                cols.Add(number)
                cols.Add(New GridColumn("AccountName", ResourceManager.GetResourceString(Me.GetType(), "Name"), 0, FormatType.Text, "", show(Function(v) v.ShowMAAccountName), 120))
                cols.Add(New GridColumn("DayTheoPL", ResourceManager.GetResourceString(Me.GetType(), "Day Theo P&L"), 0, FormatType.Text, "", show(Function(v) v.ShowMADayTheoPL), 80))
                ' ApplyWeight changes only which header resource is used; the cell values come
                ' from AccountResults either way.
                cols.Add(New GridColumn("Delta", ResourceManager.GetResourceString(Me.GetType(), If(Config.ApplyWeight, "W Delta", "Delta")), 0, FormatType.Text, "", show(Function(v) v.ShowMADelta), 70))
                cols.Add(New GridColumn("Vega", ResourceManager.GetResourceString(Me.GetType(), If(Config.ApplyWeight, "W Vega$", "Vega$")), 0, FormatType.Text, "", show(Function(v) v.ShowMAVega), 70))
                cols.Add(New GridColumn("Gamma", ResourceManager.GetResourceString(Me.GetType(), If(Config.ApplyWeight, "W Gamma", "Gamma")), 0, FormatType.Text, "", show(Function(v) v.ShowMAGamma), 70))
                cols.Add(New GridColumn("Theta", ResourceManager.GetResourceString(Me.GetType(), If(Config.ApplyWeight, "W Theta$", "Theta$")), 0, FormatType.Text, "", show(Function(v) v.ShowMATheta), 70))
                cols.Add(New GridColumn("WorstCaseShockImpactCash", ResourceManager.GetResourceString(Me.GetType(), "Worst Shock Impact"), 0, FormatType.Text, "", show(Function(v) v.ShowMAWorstCaseShockImpactCash), 90))
                cols.Add(New GridColumn("RiskNumberPercentageUsed", ResourceManager.GetResourceString(Me.GetType(), "Risk # Used"), 0, FormatType.Text, "", show(Function(v) v.ShowMARiskNumberPercentageUsed), 70))
                cols.Add(New GridColumn("WorstCaseShockImpactLocation", ResourceManager.GetResourceString(Me.GetType(), "Worst Shock Location"), 0, FormatType.Text, "", show(Function(v) v.ShowMAWorstCaseShockImpactLocation), 120))
                cols.Add(New GridColumn("RiskNumber", ResourceManager.GetResourceString(Me.GetType(), "Risk #"), 0, FormatType.Text, "", show(Function(v) v.ShowMARiskNumber), 80))
                Dim showslides As Boolean = show(Function(v) v.ShowMAEquitySlides)
                ' One column per slide index; for example, a low index of -3 and a high index of 3
                ' give seven columns, Slide_-3 to Slide_3, with Slide_0 headed "PE Change". The
                ' Tag holds the index so the format handler can read it back.
                For i As Integer = Config.GetSlideLowIndex() To Config.GetSlideHighIndex()
                    Dim scol As New GridColumn(String.Format("Slide_{0}", i), If(i = 0, ResourceManager.GetResourceString(Me.GetType(), "PE Change"), i.ToString()), 0, FormatType.Text, "", showslides, 70)
                    scol.Tag = i
                    scol.Style.TextAlignment = TextAlignment.MiddleRight
                    cols.Add(scol)
                Next
                ' Everything except the three text columns is right-aligned; the slide columns
                ' were already set in the loop.
                For Each c As GridColumn In cols
                    If c.Name <> "AccountNumber" AndAlso c.Name <> "AccountName" AndAlso c.Name <> "WorstCaseShockImpactLocation" Then c.Style.TextAlignment = TextAlignment.MiddleRight
                Next
                Grid.AddColumns(cols.ToArray())
                Grid.SortColumn(number, SortDirection.Ascending, False)
                ' Rows are found by data element 1, the account ID, which matches the UpdateID
                ' placed second in each row's data.
                Grid.SetFindDataIndex(1)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                Grid.EndUpdate()
            End Try
        End Sub

        Public Overrides Sub OnGetRowData(ByRef reportrowdata As List(Of Object()), ByRef reportrowdataex As IEnumerable(Of ExclusionRow))
            Try
                ' Once the grid is gone or the report is disposed, the caller's lists are left
                ' untouched.
                If Grid Is Nothing OrElse IsDisposed Then Return
                ' Inner joins drop any net position without a matching market, underlying or
                ' account. The slide intervals are built once per position and shared by the AFC
                ' and slide results. ToList runs the query once for all the later Where calls.
                Dim positions = (From n In D.NetPos
                                 Join m In D.Markets On n.MarketID Equals m.MarketID
                                 Join u In D.UndMarkets On m.UndMarketID Equals u.uMarketID
                                 Join a In D.Accounts On n.AccountID Equals a.AccountID
                                 Let si = SlideIntervals.CreateSlideIntervalChangeResults(u, Config)
                                 Let afc = AFCResults.CreateAFCResults(si, m, u, Config)
                                 Select Account = a, Market = m, Und = u,
                                        Greeks = GreekResults.CreateGreekResults(m, u, n, Config),
                                        Slides = SlideResults.CreateSlideResults(si, a, n, m, u, afc, Config),
                                        Supported = RecordSupported.CreateRecordSupported(a, m)).ToList()

                ' Accounts in a mode the analyzer cannot price are listed as exclusions.
                Dim exclusions As New List(Of ExclusionRow)
                ' Each account gets a row even with no positions, because the aggregates start
                ' from empty GreekResults and SlideResults. An account that is not supported gets
                ' only an exclusion row and no data row.
                For Each a As AccountInfo In D.Accounts
                    Dim accountsupported As RecordSupported = RecordSupported.CreateRecordSupported(a, Nothing)
                    If accountsupported.IsNotSupported Then
                        exclusions.Add(New AccountExclusionRow(a))
                        Continue For
                    End If
                    ' Positions in unsupported markets are left out of the account's sums; they
                    ' appear as market exclusions instead.
                    Dim mine = positions.Where(Function(p) p.Account.Equals(a) AndAlso Not p.Supported.IsNotSupported).ToList()
                    Dim greeks As GreekResults = mine.Aggregate(New GreekResults(OptionsMath.FutureOptionType.NONE), Function(total, p) GreekResults.Sum(total, p.Greeks))
                    Dim slides As SlideResults = mine.Aggregate(New SlideResults(), Function(total, p) SlideResults.Sum(p.Slides, total))
                    Dim row As New AccountRow(a, New AccountResults(a, greeks, slides))
                    ' The row data layout is element 0 for the AccountRow and element 1 for the
                    ' account ID, matching the column data indexes set in OnInitGrid.
                    reportrowdata.Add(New Object() {row, row.UpdateID})
                Next
                ' Only market-level exclusions are taken from positions, since account-level ones
                ' were added in the loop. Distinct keeps several positions in one market from each
                ' adding a row, as far as ExclusionRow equality allows.
                exclusions.AddRange(positions.Where(Function(p) p.Supported.IsNotSupported AndAlso p.Supported.Type = RecordSupported.NotSupportedType.Market).
                                              Select(Function(p) CType(New MarketExclusionRow(p.Market, p.Und, p.Supported, ""), ExclusionRow)).Distinct())
                reportrowdataex = exclusions
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub OnGridCustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs)
            Try
                ' Rows whose first data element is not an AccountRow keep their default text.
                Dim row As AccountRow = TryCast(e.Row.RowData(0), AccountRow)
                If row Is Nothing Then Return
                Dim r As AccountResults = row.AccountResults
                ' Whole dollars with the sign placed before the symbol; for example, -1234.6 shows
                ' as "-$1,235".
                Dim money As String = "{0:$#,##0;-$#,##0}"
                Select Case e.Column.Name
                    Case "AccountNumber" : e.FormattedValue = row.AccountNumber
                    Case "AccountName" : e.FormattedValue = row.AccountName
                    Case "DayTheoPL" : e.FormattedValue = FormatValue(money, r.DayTheoPL)
                    Case "Delta" : e.FormattedValue = FormatValue("{0:#,##0.00}", r.Delta)
                    Case "Vega" : e.FormattedValue = FormatValue(money, r.Vega)
                    Case "Gamma" : e.FormattedValue = FormatValue("{0:#,##0.0000}", r.Gamma)
                    Case "Theta" : e.FormattedValue = FormatValue(money, r.Theta)
                    Case "WorstCaseShockImpactCash" : e.FormattedValue = FormatValue(money, r.WorstCaseShockImpactCash)
                    Case "RiskNumberPercentageUsed" : e.FormattedValue = FormatValue("{0:0.0%}", r.RiskNumberPercentageUsed)
                    ' The stored location is a resource key, so it is shown in its translated
                    ' form.
                    Case "WorstCaseShockImpactLocation" : e.FormattedValue = ResourceManager.GetResourceString(Me.GetType(), r.WorstCaseShockImpactLocation)
                    Case "RiskNumber" : e.FormattedValue = If(r.RiskNumber.HasValue, String.Format(money, r.RiskNumber.Value), "")
                    Case Else
                        ' Slide columns are recognised by their numeric Tag; Tag 2, for example,
                        ' looks up PositionEquityChange at slide index 2, and a missing value
                        ' shows blank.
                        If e.Column.Tag IsNot Nothing AndAlso IsNumeric(e.Column.Tag) Then
                            Dim value As String = ""
                            e.FormattedValue = If(r.EquitySlides.TryGetValueDisplay("PositionEquityChange", CInt(e.Column.Tag), value), value, "")
                        End If
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' A missing value shows as an empty cell rather than as zero.
        ''' </summary>
        Private Shared Function FormatValue(ByVal format As String, ByVal value As Double?) As String
            Return If(value.HasValue, String.Format(format, value.Value), "")
        End Function

        ''' <summary>A risk number more than used up shows in the sell colour.</summary>
        Public Overrides Sub OnGridCustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs)
            Try
                ' Only the risk-number-used column is ever restyled.
                If e.Column.Name <> "RiskNumberPercentageUsed" Then Return
                Dim row As AccountRow = TryCast(e.Row.RowData(0), AccountRow)
                ' A null percentage counts as 0 and is never coloured; a value of 1.25, shown as
                ' 125.0%, is over 1 and takes the sell font colour.
                If row IsNot Nothing AndAlso row.AccountResults.RiskNumberPercentageUsed.GetValueOrDefault() > 1 Then
                    e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' An unknown name, a Nothing value or a value not of type T all return False and leave
        ''' value unchanged. Only rows backed by an AccountRow can answer.
        ''' </summary>
        Public Overrides Function TryGetHitTestValue(Of T)(ByVal row As GridRow, ByVal col As GridColumn, ByVal name As String, ByRef value As T) As Boolean
            If row Is Nothing Then Return False
            Dim accountrow As AccountRow = TryCast(row.RowData(0), AccountRow)
            If accountrow Is Nothing Then Return False
            Dim result As Object = Nothing
            Select Case name
                Case "AccountID" : result = accountrow.AccountID
                Case "AccountResults" : result = accountrow.AccountResults
            End Select
            If result IsNot Nothing AndAlso TypeOf result Is T Then
                value = DirectCast(result, T)
                Return True
            End If
            Return False
        End Function
    End Class

End Namespace
