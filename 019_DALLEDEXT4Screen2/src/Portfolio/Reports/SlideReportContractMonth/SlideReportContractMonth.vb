Namespace Portfolio.Reports.SlideReportContractMonth

    ''' <summary>
    ''' Slide report by underlying month: one group per underlying futures month, its own and its
    ''' options' positions added up at the underlying's step prices.
    ''' </summary>
    Friend Class SlideReportContractMonth
        Inherits SlideReportBase

        ''' <summary>
        ''' The exclusions are built from every position row, supported or not. Only the supported
        ''' rows are then grouped, so a position never shows both as an exclusion and inside a
        ''' group.
        ''' </summary>
        Protected Overrides Function GetRowSources(ByRef rowsex As IEnumerable(Of ExclusionRow)) As IEnumerable(Of SlideRowSource)
            Dim rows As List(Of PositionRow) = GetPositionRows()
            rowsex = GetExclusions(rows)
            Dim sources As New List(Of SlideRowSource)
            ' The group key is the UndMarketInfo itself, so rows land in one group only when their
            ' r.Und values are equal under that type's equality. Exchange, contract, market,
            ' description and expiry are all read from that key.
            For Each g In rows.Where(Function(r) Not r.Supported.IsNotSupported).GroupBy(Function(r) r.Und)
                Dim u As UndMarketInfo = g.Key
                Dim first As PositionRow = g.First()
                ' Intervals, AFC and Supported come from the group's first row only. SumResults(g)
                ' adds the results of every row in the group.
                Dim gr As New GroupRow(u.uExchangeID, u.uContractID, u.uMarketID, u.uStrategyType, u.uContractDescription, u.uDescription, u.uExpiry,
                                       u.uConvDef, first.Intervals, SumResults(g), first.AFC, first.Supported)
                ' The header joins the contract header and the expiry display with " - ". The
                ' market fields and the Und fields both carry the underlying's IDs, because the
                ' group is the underlying month itself.
                sources.Add(New SlideRowSource With {
                    .Row = gr, .UpdateID = gr.UpdateID, .SortValue = gr.SortValue,
                    .Header = String.Format("{0} - {1}", GetContractHeader(gr.UndContDesc, gr.UndContractID), GetExpiryDateDisplay(gr.UndExpiry)),
                    .Intervals = gr.SlideIntervals, .AFC = gr.AFCResults, .Results = gr.Results, .FutureOption = GetGroupFutureOption(g),
                    .ExchangeID = gr.UndExchangeID, .ContractID = gr.UndContractID, .MarketID = gr.UndMarketID, .Expiry = gr.UndExpiry,
                    .UndExchangeID = gr.UndExchangeID, .UndContractID = gr.UndContractID, .UndMarketID = gr.UndMarketID, .UndExpiry = gr.UndExpiry})
            Next
            ' This is empty when there are no supported rows; rowsex is still set.
            Return sources
        End Function
    End Class

End Namespace
