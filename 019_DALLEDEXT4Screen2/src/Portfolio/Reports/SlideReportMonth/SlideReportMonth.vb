Namespace Portfolio.Reports.SlideReportMonth

    ''' <summary>
    ''' Slide report by contract month: one group per futures or options month in the account,
    ''' positions of all strikes added up, under the month's own step prices.
    ''' </summary>
    Friend Class SlideReportMonth
        Inherits SlideReportBase

        ''' <summary>
        ''' Only supported rows are grouped; rowsex receives the exclusions of the full list.
        ''' </summary>
        Protected Overrides Function GetRowSources(ByRef rowsex As IEnumerable(Of ExclusionRow)) As IEnumerable(Of SlideRowSource)
            Dim rows As List(Of PositionRow) = GetPositionRows()
            rowsex = GetExclusions(rows)
            Dim sources As New List(Of SlideRowSource)
            ' The key holds the underlying as well as the market's exchange, contract and expiry.
            ' The same contract month under two different underlyings therefore forms two groups.
            For Each g In rows.Where(Function(r) Not r.Supported.IsNotSupported).
                               GroupBy(Function(r) New With {Key r.Und, Key r.Market.ExchangeID, Key r.Market.ContractID, Key r.Market.Expiry})
                Dim first As PositionRow = g.First()
                ' Apart from the key fields, the market fields, intervals, AFC and Supported are
                ' taken from the first row; the results are summed over all rows.
                Dim gr As New GroupRow(first.Und, first.Market.ExchangeID, first.Market.ContractID, first.Market.ContractDescription, first.Market.Expiry,
                                       first.Market.FutureOption, first.Intervals, SumResults(g), first.AFC, first.Supported)
                ' The resource key is "Fut" only for futures; every other FutureOption value, NONE
                ' included, gets "Opt".
                Dim fo As String = ResourceManager.GetResourceString(Me.GetType(), If(gr.FutureOption = OptionsMath.FutureOptionType.Future, "Fut", "Opt"))
                ' Gives, for example, "<Fut or Opt text> - <contract header> <expiry display>".
                ' MarketID and UndMarketID come from the first row, because GroupRow is built
                ' without them.
                sources.Add(New SlideRowSource With {
                    .Row = gr, .UpdateID = gr.UpdateID, .SortValue = gr.SortValue,
                    .Header = String.Format("{0} - {1} {2}", fo, GetContractHeader(gr.ContractDescription, gr.ContractID), GetExpiryDateDisplay(gr.Expiry)),
                    .Intervals = gr.SlideIntervals, .AFC = gr.AFCResults, .Results = gr.SlideResults, .FutureOption = gr.FutureOption,
                    .ExchangeID = gr.ExchangeID, .ContractID = gr.ContractID, .MarketID = first.Market.MarketID, .Expiry = gr.Expiry,
                    .UndExchangeID = gr.UndExchangeID, .UndContractID = gr.UndContractID, .UndMarketID = first.Und.uMarketID, .UndExpiry = gr.UndExpiry})
            Next
            ' This list can be empty, in which case the report has no groups.
            Return sources
        End Function
    End Class

End Namespace
