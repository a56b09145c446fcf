Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Reports

    ''' <summary>
    ''' The layout the month, contract-month, contract and net slide reports share: for each group
    ''' row (SlideRowSource) one grid row per result the view shows, grouped under the group's
    ''' header, with one column per slide step whose text comes from the group's results.
    ''' Row data: 0 the source, 1 the find key (name_UpdateID), 2 group header, 3 sort value,
    ''' 4 label, 5 row name.
    ''' </summary>
    Friend MustInherit Class SlideReportBase
        Inherits ReportBase

        ''' <summary>One group row of a slide report with the values its rows and hit tests read.</summary>
        Friend Class SlideRowSource
            Public Row As Object
            ''' <summary>
            ''' A row's find key is its row name joined to UpdateID, for example Delta_X. Two groups
            ''' with the same UpdateID would therefore give the same key for a row name.
            ''' </summary>
            Public UpdateID As String = ""
            Public Header As String = ""
            ''' <summary>
            ''' OnGetRowData appends a three-digit running number to SortValue. Groups therefore
            ''' sort by SortValue as text, and rows inside a group keep their list order.
            ''' </summary>
            Public SortValue As String = ""
            ''' <summary>
            ''' Any of these may be Nothing; TryGetValueDisplay then answers False for names that
            ''' depend on it. A Nothing Margins also drops the margin rows in OnGetRowData.
            ''' </summary>
            Public Intervals As SlideIntervalResults
            Public AFC As AFCResults
            Public Results As SlideResults
            Public Margins As MarginResults
            ''' <summary>
            ''' Selects FutureRowNames or OptionRowNames. Only an Option source answers the
            ''' ModelBuilder and Solver hit-test names.
            ''' </summary>
            Public FutureOption As OptionsMath.FutureOptionType
            Public ExchangeID As String = ""
            Public ContractID As String = ""
            Public MarketID As String = ""
            Public Expiry As Integer
            Public UndExchangeID As String = ""
            Public UndContractID As String = ""
            Public UndMarketID As String = ""
            Public UndExpiry As Integer

            ''' <summary>
            ''' Price reads the AFC results under the name "AFC", and IntervalChange reads the
            ''' interval results. Both return from the Select and never fall through. Every other
            ''' name is tried on Results first and then on Margins, so a name both can answer shows
            ''' the slide result.
            ''' </summary>
            Public Function TryGetValueDisplay(ByVal name As String, ByVal index As Integer, ByRef value As String) As Boolean
                Select Case name
                    Case "Price"
                        Return AFC IsNot Nothing AndAlso AFC.TryGetValueDisplay("AFC", index, value)
                    Case "IntervalChange"
                        Return Intervals IsNot Nothing AndAlso Intervals.TryGetValueDisplay(index, value)
                End Select
                If Results IsNot Nothing AndAlso Results.TryGetValueDisplay(name, index, value) Then Return True
                Return Margins IsNot Nothing AndAlso Margins.TryGetValueDisplay(name, index, value)
            End Function
        End Class

        ''' <summary>
        ''' These are positions in each row's data array as OnGetRowData builds it. Every slide
        ''' column binds cSource, and the other indexes are read through the row.
        ''' </summary>
        Private Const cSource As Integer = 0
        Private Const cFindKey As Integer = 1
        Private Const cHeader As Integer = 2
        Private Const cSort As Integer = 3
        Private Const cLabel As Integer = 4
        Private Const cName As Integer = 5

        ''' <summary>Rows of a future month; an option month adds the shock, greek, count and skew rows.</summary>
        Private Shared ReadOnly FutureRowNames As String() = {"Price", "IntervalChange", "PriorDayInvTheoPL", "TodaysInvTheoPL", "TheoPL", "PLChange", "PositionEquityChange", "Delta"}
        ''' <summary>
        ''' The order of these arrays is the row order inside a group, because OnGetRowData numbers
        ''' rows as it walks them.
        ''' </summary>
        Private Shared ReadOnly OptionRowNames As String() = {"Price", "IntervalChange", "PriorDayInvTheoPL", "TodaysInvTheoPL", "TheoPL", "PLChange",
            "PositionEquityShockUp", "PositionEquity", "PositionEquityShockDown", "PositionEquitySlideAndShockUpChange", "PositionEquityShockUpChange",
            "PositionEquityChange", "PositionEquityShockDownChange", "PositionEquitySlideAndShockDownChange", "PositionEquityChangeAtExpiration",
            "PositionEquityAtExpiration", "PEChangeShockImpactUndUpVolUp", "PEChangeShockImpactUndUpVolDown", "PEChangeShockImpactUndDownVolUp",
            "PEChangeShockImpactUndDownVolDown", "MaintenanceMarginUVS", "MaintenanceMargin", "MaintenanceMarginLVS", "InitialMarginUVS", "InitialMargin",
            "InitialMarginLVS", "Delta", "ExpiryDelta", "Vega", "Gamma", "Theta", "OEV", "OEG", "OET", "DeltaTime", "VegaTime", "DeltaVol", "VegaVol",
            "DeltaInterestRate", "NetOptionCountUpside", "NetOptionCountDownside", "NetOptionCount", "NetOptionCountAboveUnderlying",
            "NetOptionCountBelowUnderlying", "SkewRiskCashUpside", "SkewRiskCashDownside", "SkewRiskDeltaUpside", "SkewRiskDeltaDownside",
            "SkewRiskVegaUpside", "SkewRiskVegaDownside"}

        ''' <summary>The group rows of the report; unsupported markets go to rowsex.</summary>
        Protected MustOverride Function GetRowSources(ByRef rowsex As IEnumerable(Of ExclusionRow)) As IEnumerable(Of SlideRowSource)

        ''' <summary>Slide reports value options through the underlying's prices.</summary>
        Public Overrides Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
            ' Set on every call without looking at the rows, so every slide report asks for
            ' underlying subscriptions.
            required = True
        End Sub

        Public Overrides Sub OnInitGrid()
            ' Every column change sits between BeginUpdate and EndUpdate, and the Finally ends the
            ' update even when building the columns throws.
            Grid.BeginUpdate()
            Try
                Dim cols As New List(Of GridColumn)
                ' UpdateID and SortID are created with width 0. They carry the find key and the
                ' sort text, not values for display.
                cols.Add(New GridColumn("UpdateID", "UpdateID", cFindKey, FormatType.Text, "", False, 0))
                Dim header As New GridColumn("GroupID", ResourceManager.GetResourceString(Me.GetType(), "Group"), cHeader, FormatType.Text, "", False, 120)
                cols.Add(header)
                Dim sortid As New GridColumn("SortID", "SortID", cSort, FormatType.Text, "", False, 0)
                cols.Add(sortid)
                Dim label As New GridColumn("Label", ResourceManager.GetResourceString(Me.GetType(), "Steps"), cLabel, FormatType.Text, "", True, 200)
                label.FixedLocation = ColumnFixedLocation.Left
                cols.Add(label)
                ' One column is built per slide step from the config's low index to its high
                ' index. For example, -3 to 3 gives seven columns, Slide_-3 through Slide_3. Step
                ' 0 has an empty caption and bold text.
                For i As Integer = Config.GetSlideLowIndex() To Config.GetSlideHighIndex()
                    ' The Tag holds the slide step; the text comes from OnGridCustomFormatCellDisplayText.
                    Dim scol As New GridColumn(String.Format("Slide_{0}", i), If(i = 0, "", i.ToString()), cSource, FormatType.Text, "", True, 70)
                    scol.Tag = i
                    scol.Style.TextAlignment = TextAlignment.MiddleRight
                    If i = 0 Then scol.Style.FontStyle = FontStyle.Bold
                    cols.Add(scol)
                Next
                Grid.AddColumns(cols.ToArray())
                ' Grouping on the header column puts each group's rows under its header. Sorting
                ' by SortID then orders the groups and the rows inside them, and the find index
                ' locates a row by its name_UpdateID key.
                Grid.GroupMode = GroupMode.OnTopBold
                header.IsGrouped = True
                Grid.SortColumn(sortid, SortDirection.Ascending, False)
                Grid.SetFindDataIndex(cFindKey)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                Grid.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Rows follow source order, and within a source they follow the order of its row-name
        ''' array, leaving out names the view disables. Exclusion rows come back through
        ''' reportrowdataex from GetRowSources.
        ''' </summary>
        Public Overrides Sub OnGetRowData(ByRef reportrowdata As List(Of Object()), ByRef reportrowdataex As IEnumerable(Of ExclusionRow))
            Try
                If Grid Is Nothing OrElse IsDisposed Then Return
                ' When no view is found, no row name is filtered out.
                Dim view As Config.ViewConfig = SharedSettingsHost.Instance.PortfolioViews.GetView(Config.ViewID)
                ' order runs across all groups and does not restart per group. A SortValue of A
                ' with order 7 gives A_007, so text order matches number order while order stays
                ' below 1000.
                Dim order As Integer = 0
                ' ToList enumerates GetRowSources fully before any row is built.
                For Each source As SlideRowSource In GetRowSources(reportrowdataex).ToList()
                    ' A group gets the short future rows only when its source is a Future; any
                    ' other type gets the option rows.
                    Dim names As String() = If(source.FutureOption = OptionsMath.FutureOptionType.Future, FutureRowNames, OptionRowNames)
                    For Each name As String In names
                        If view IsNot Nothing AndAlso Not view.IsConfigEnabled(name) Then Continue For
                        ' Margins are estimated only where a report sums them (the net report).
                        If source.Margins Is Nothing AndAlso (name.StartsWith("MaintenanceMargin") OrElse name.StartsWith("InitialMargin")) Then Continue For
                        ' The order number keeps the rows of a group in the order above.
                        reportrowdata.Add(New Object() {source, String.Format("{0}_{1}", name, source.UpdateID), source.Header,
                                                        String.Format("{0}_{1:000}", source.SortValue, order), GetLabel(name, Config.ApplyWeight), name})
                        order += 1
                    Next
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub OnGridCustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs)
            Try
                ' Only slide columns carry a numeric Tag, so every other column keeps its normal
                ' text.
                If e.Column.Tag Is Nothing OrElse Not IsNumeric(e.Column.Tag) Then Return
                Dim source As SlideRowSource = TryCast(e.Row.RowData(cSource), SlideRowSource)
                Dim name As String = TryCast(e.Row.RowData(cName), String)
                Dim value As String = ""
                ' The Tag is the slide step, so the same row name shows a different result in each
                ' slide column.
                If source IsNot Nothing AndAlso source.TryGetValueDisplay(name, CInt(e.Column.Tag), value) Then
                    e.FormattedValue = value
                Else
                    ' A cell with no result gets empty text, not text taken from the bound source
                    ' object.
                    e.FormattedValue = ""
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Maps a hit-test name to a value of the row's source. A name not listed, a Nothing value,
        ''' or a value not of type T gives False.
        ''' </summary>
        Public Overrides Function TryGetHitTestValue(Of T)(ByVal row As GridRow, ByVal col As GridColumn, ByVal name As String, ByRef value As T) As Boolean
            Try
                If row Is Nothing Then Return False
                Dim source As SlideRowSource = TryCast(row.RowData(cSource), SlideRowSource)
                If source Is Nothing Then Return False
                Dim isoption As Boolean = source.FutureOption = OptionsMath.FutureOptionType.Option
                Dim result As Object = Nothing
                Select Case name
                    ' RowName comes from the row data and not the source, because one source backs
                    ' many rows.
                    Case "RowName" : result = row.RowData(cName)
                    Case "SlideResults" : result = source.Results
                    Case "FutureOption" : result = source.FutureOption
                    Case "ExchangeID_ContractWindow" : result = source.ExchangeID
                    Case "ContractID_ContractWindow" : result = source.ContractID
                    Case "MarketID_ContractWindow" : result = source.MarketID
                    Case "UndExchangeID_ContractWindow" : result = source.UndExchangeID
                    Case "UndContractID_ContractWindow" : result = source.UndContractID
                    Case "UndMarketID_ContractWindow" : result = source.UndMarketID
                    Case "UndExpiry" : result = source.UndExpiry
                    ' For a Future source these names leave result as Nothing, so the hit test
                    ' fails.
                    Case "ExchangeID_ModelBuilder", "ExchangeID_Solver" : If isoption Then result = source.ExchangeID
                    Case "ContractID_ModelBuilder", "ContractID_Solver" : If isoption Then result = source.ContractID
                    Case "Expiry_ModelBuilder" : If isoption Then result = source.Expiry
                End Select
                ' No conversion is attempted: asking Integer for Expiry_ModelBuilder succeeds,
                ' while asking String for it returns False.
                If result IsNot Nothing AndAlso TypeOf result Is T Then
                    value = DirectCast(result, T)
                    Return True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function

#Region " Labels "
        ''' <summary>
        ''' The English text of each row label, used as the resource key when the label is looked
        ''' up.
        ''' </summary>
        Private Shared ReadOnly moLabels As New Dictionary(Of String, String) From {
            {"Price", "Price"}, {"IntervalChange", "Interval Change"},
            {"PriorDayInvTheoPL", "Change to Theo P&L: Previous Inventory Only"}, {"TodaysInvTheoPL", "Change to Theo P&L: Today's Trades Only"},
            {"TheoPL", "Change to Theo P&L"}, {"PLChange", "Change to Theo P&L Change"},
            {"PositionEquity", "PE Shock Matrix: Slide"}, {"PositionEquityChange", "PE Change: Shock Matrix of Slide"},
            {"PositionEquityShockUpChange", "PE Change: Shock Matrix of Vol Up"}, {"PositionEquityShockDownChange", "PE Change: Shock Matrix of Vol Down"},
            {"PositionEquitySlideAndShockUpChange", "PE Change: Shock Matrix of Slide and Vol Up"}, {"PositionEquitySlideAndShockDownChange", "PE Change: Shock Matrix of Slide and Vol Down"},
            {"PositionEquityShockUp", "PE: Shock Matrix of Slide and Vol Up"}, {"PositionEquityShockDown", "PE: Shock Matrix of Slide and Vol Down"},
            {"PositionEquityChangeAtExpiration", "PE Change: at Expiration: Slide"}, {"PositionEquityAtExpiration", "PE at Expiration: Slide"},
            {"PEChangeShockImpactUndUpVolUp", "PE Change: Shock Impact Und. Up Vol. Up"}, {"PEChangeShockImpactUndUpVolDown", "PE Change: Shock Impact Und. Up Vol. Down"},
            {"PEChangeShockImpactUndDownVolUp", "PE Change: Shock Impact Und. Down Vol. Up"}, {"PEChangeShockImpactUndDownVolDown", "PE Change: Shock Impact Und. Down Vol. Down"},
            {"MaintenanceMarginUVS", "EMM Upper Variance Scan"}, {"MaintenanceMargin", "EMM (Est. Maintanence Margin)"}, {"MaintenanceMarginLVS", "EMM Lower Variance Scan"},
            {"InitialMarginUVS", "EIM Higher Variance Scan"}, {"InitialMargin", "EIM (Est. Initial Margin)"}, {"InitialMarginLVS", "EIM Lower Variance Scan"},
            {"Delta", "Delta"}, {"ExpiryDelta", "Expiry Delta"}, {"Vega", "Vega$"}, {"Gamma", "Gamma"}, {"Theta", "Theta$"},
            {"OEV", "OEV"}, {"OEG", "OEG"}, {"OET", "OET"}, {"DeltaTime", "DeltaTime"}, {"VegaTime", "Vega$Time"},
            {"DeltaVol", "DeltaVol"}, {"VegaVol", "Vega$Vol"}, {"DeltaInterestRate", "DeltaInterestRate"},
            {"NetOptionCountUpside", "Upside Net Option Count"}, {"NetOptionCountDownside", "Downside Net Option Count"},
            {"NetOptionCount", "Net Option Count"}, {"NetOptionCountAboveUnderlying", "Above Underlying Net Option Count"},
            {"NetOptionCountBelowUnderlying", "Below Underlying Net Option Count"},
            {"SkewRiskCashUpside", "Upside Skew Risk $"}, {"SkewRiskCashDownside", "Downside Skew Risk $"},
            {"SkewRiskDeltaUpside", "Upside Skew Risk Delta"}, {"SkewRiskDeltaDownside", "Downside Skew Risk Delta"},
            {"SkewRiskVegaUpside", "Upside Skew Risk Vega$"}, {"SkewRiskVegaDownside", "Downside Skew Risk Vega$"}}

        ''' <summary>The row label; with weighting on the greeks read "Weighted ...".</summary>
        Protected Function GetLabel(ByVal name As String, ByVal weighted As Boolean) As String
            ' The key passed to the resource manager is the dictionary's English text, not the row
            ' name. Every name in FutureRowNames and OptionRowNames has an entry.
            Dim text As String = name
            moLabels.TryGetValue(name, text)
            text = ResourceManager.GetResourceString(Me.GetType(), text)
            ' Only these 13 greek names take the Weighted prefix; P&L, equity, margin, count and
            ' skew rows keep their label. For example, weighted Vega shows the Weighted resource
            ' text followed by the resource text for "Vega$".
            If weighted Then
                Select Case name
                    Case "Delta", "ExpiryDelta", "Vega", "Gamma", "Theta", "OEV", "OEG", "OET", "DeltaTime", "VegaTime", "DeltaVol", "VegaVol", "DeltaInterestRate"
                        text = String.Format("{0} {1}", ResourceManager.GetResourceString(Me.GetType(), "Weighted"), text)
                End Select
            End If
            Return text
        End Function
#End Region

        ''' <summary>One position joined with its market, underlying, account and slide results.</summary>
        Friend Class PositionRow
            Public Account As AccountInfo
            Public NetPos As NetPositionInfo
            Public Market As MarketInfo
            Public Und As UndMarketInfo
            Public Intervals As SlideIntervalResults
            Public AFC As AFCResults
            Public Results As SlideResults
            ''' <summary>
            ''' GetExclusions reads Supported to decide which markets produce exclusion rows.
            ''' </summary>
            Public Supported As RecordSupported
        End Class

        ''' <summary>Every position of the run with its results; positions without a known underlying drop out.</summary>
        Protected Function GetPositionRows() As List(Of PositionRow)
            ' These are inner joins, so a position yields no row when its market, that market's
            ' underlying or its account is missing from the lists. Each joined row builds its
            ' interval results from the underlying and config, then AFC results from those, then
            ' slide results from both with the account, position and market. Each step therefore
            ' needs the one before it.
            Return (From n In D.NetPos
                    Join m In D.Markets On n.MarketID Equals m.MarketID
                    Join u In D.UndMarkets On m.UndMarketID Equals u.uMarketID
                    Join a In D.Accounts On n.AccountID Equals a.AccountID
                    Let si = SlideIntervals.CreateSlideIntervalChangeResults(u, Config)
                    Let afc = AFCResults.CreateAFCResults(si, m, u, Config)
                    Select New PositionRow With {.Account = a, .NetPos = n, .Market = m, .Und = u, .Intervals = si, .AFC = afc,
                                                 .Results = SlideResults.CreateSlideResults(si, a, n, m, u, afc, Config),
                                                 .Supported = RecordSupported.CreateRecordSupported(m)}).ToList()
        End Function

        ''' <summary>One exclusion row per unsupported market.</summary>
        Protected Shared Function GetExclusions(ByVal rows As IEnumerable(Of PositionRow)) As IEnumerable(Of ExclusionRow)
            ' Each unsupported position yields one MarketExclusionRow. Distinct merges repeats by
            ' that type's own equality, and ToList materializes the result once.
            Return rows.Where(Function(r) r.Supported.IsNotSupported).
                        Select(Function(r) CType(New MarketExclusionRow(r.Market, r.Und, r.Supported, ""), ExclusionRow)).Distinct().ToList()
        End Function

        ''' <summary>The slide results of the rows added up.</summary>
        Protected Shared Function SumResults(ByVal rows As IEnumerable(Of PositionRow)) As SlideResults
            ' Starts from a new SlideResults and adds each row's results in turn; with no rows the
            ' total is that new, empty SlideResults.
            Return rows.Aggregate(New SlideResults(), Function(total, r) SlideResults.Sum(r.Results, total))
        End Function

        ''' <summary>Future when every row is a future, else Option (the rows shown for the group).</summary>
        Protected Shared Function GetGroupFutureOption(ByVal rows As IEnumerable(Of PositionRow)) As OptionsMath.FutureOptionType
            ' All returns True for no rows, so an empty group counts as a Future.
            Return If(rows.All(Function(r) r.Market.FutureOption = OptionsMath.FutureOptionType.Future), OptionsMath.FutureOptionType.Future, OptionsMath.FutureOptionType.Option)
        End Function

        ''' <summary>Header of a contract: "Description (ID)".</summary>
        Protected Shared Function GetContractHeader(ByVal description As String, ByVal contractid As String) As String
            ' Trim removes only outer spaces. An empty description with ID CL gives " (CL)", which
            ' trims to "(CL)".
            Return String.Format("{0} ({1})", description, contractid).Trim()
        End Function
    End Class

End Namespace
