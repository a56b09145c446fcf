Namespace Portfolio.Reports.SlideReportContract

    ''' <summary>
    ''' Slide report by underlying contract: every month of a contract added up step by step (each
    ''' month at its own step prices, so the contract has no single price row).
    ''' </summary>
    Friend Class SlideReportContract
        Inherits SlideReportBase

        Protected Overrides Function GetRowSources(ByRef rowsex As IEnumerable(Of ExclusionRow)) As IEnumerable(Of SlideRowSource)
            Dim rows As List(Of PositionRow) = GetPositionRows()
            rowsex = GetExclusions(rows)
            Dim sources As New List(Of SlideRowSource)
            For Each g In rows.Where(Function(r) Not r.Supported.IsNotSupported).
                               GroupBy(Function(r) New With {Key r.Und.uExchangeID, Key r.Und.uContractID, Key r.Und.uStrategyType})
                Dim first As PositionRow = g.First()
                Dim gr As New GroupRow(g.Key.uExchangeID, g.Key.uContractID, first.Und.uContractDescription, g.Key.uStrategyType,
                                       first.Intervals, SumResults(g), first.Supported)
                sources.Add(New SlideRowSource With {
                    .Row = gr, .UpdateID = gr.UpdateID, .SortValue = gr.SortValue,
                    .Header = GetContractHeader(gr.UndContractDesription, gr.UndContractID),
                    .Intervals = gr.SlideIntervals, .Results = gr.SlideResults, .FutureOption = GetGroupFutureOption(g),
                    .ExchangeID = gr.UndExchangeID, .ContractID = gr.UndContractID,
                    .UndExchangeID = gr.UndExchangeID, .UndContractID = gr.UndContractID})
            Next
            Return sources
        End Function
    End Class

End Namespace
