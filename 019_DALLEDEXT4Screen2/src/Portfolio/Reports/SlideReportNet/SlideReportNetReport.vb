Namespace Portfolio.Reports.SlideReportNet

    ''' <summary>
    ''' Net slide report: one group per underlying contract and one for the whole portfolio, with
    ''' the estimated margins. A contract's margin is the sum of its positions' scenarios, then
    ''' Update takes the worst scenario and adds the spread charge for its inter-month spreads.
    ''' </summary>
    Friend Class SlideReportNet
        Inherits SlideReportBase

        ''' <summary>
        ''' Contract groups come first, in a single pass. The portfolio row is added last, built
        ''' from the contracts already collected.
        ''' </summary>
        Protected Overrides Function GetRowSources(ByRef rowsex As IEnumerable(Of ExclusionRow)) As IEnumerable(Of SlideRowSource)
            Dim rows As List(Of PositionRow) = GetPositionRows()
            rowsex = GetExclusions(rows)
            Dim sources As New List(Of SlideRowSource)
            Dim contracts As New List(Of ContractGroupRow)
            ' The key is only the underlying's exchange and contract, so positions with different
            ' strategy types under one contract go into one group.
            For Each g In rows.Where(Function(r) Not r.Supported.IsNotSupported).
                               GroupBy(Function(r) New With {Key r.Und.uExchangeID, Key r.Und.uContractID})
                Dim first As PositionRow = g.First()
                ' Both stay Nothing until the first position or month supplies a value. The first
                ' value is used as it is and later ones are summed onto it.
                Dim margins As MarginResults = Nothing
                Dim deltas As DeltaResults = Nothing
                ' Deltas are first added within each underlying month with ContractMonthSum. Each
                ' month total is then merged into the contract total with ContractSum, so the two
                ' levels use different sum rules.
                For Each monthrows In g.GroupBy(Function(r) r.Und)
                    Dim monthdeltas As DeltaResults = New DeltaResults()
                    For Each r As PositionRow In monthrows
                        Dim positionmargins As MarginResults = MarginResults.CreateMarginResults(r.Intervals, r.NetPos, r.Market, r.Und, r.AFC, Config)
                        margins = If(margins Is Nothing, positionmargins, MarginResults.Sum(positionmargins, margins))
                        monthdeltas = DeltaResults.ContractMonthSum(DeltaResults.CreateDeltaResults(r.Intervals, r.NetPos, r.Market, r.Und, r.AFC, Config), monthdeltas)
                    Next
                    deltas = DeltaResults.ContractSum(monthdeltas, If(deltas, New DeltaResults()))
                Next
                ' Both figures are plain averages over the group's position rows, each row
                ' weighing the same. For example, three rows at 75 and one at 100 give 81.25.
                Dim mainttoinitial As Double = g.Average(Function(r) r.Und.GetMaintToInitialPerc(r.Account.MarginType))
                Dim spreadcharge As Double = g.Average(Function(r) r.Und.uSpreadCharge)
                ' When no margin results were produced, Update is skipped and the contract carries
                ' Nothing as its margins.
                If margins IsNot Nothing Then margins.Update(deltas, mainttoinitial, spreadcharge)
                Dim gr As New ContractGroupRow(g.Key.uExchangeID, first.Market.ExchangeDesription, g.Key.uContractID, first.Und.uContractDescription,
                                               SumResults(g), margins, mainttoinitial, spreadcharge, first.Supported)
                contracts.Add(gr)
                ' Exchange X with contract Y gives the UpdateID "X_Y" and the SortValue "1_X_Y".
                ' These sort after the portfolio row's "0_Net".
                sources.Add(New SlideRowSource With {
                    .Row = gr, .UpdateID = String.Format("{0}_{1}", gr.UndExchangeID, gr.UndContractID),
                    .SortValue = String.Format("1_{0}_{1}", gr.UndExchangeID, gr.UndContractID),
                    .Header = GetContractHeader(gr.UndContractDescription, gr.UndContractID),
                    .Results = gr.SlideResults, .Margins = gr.MarginResults, .FutureOption = GetGroupFutureOption(g),
                    .ExchangeID = gr.UndExchangeID, .ContractID = gr.UndContractID, .UndExchangeID = gr.UndExchangeID, .UndContractID = gr.UndContractID})
            Next
            ' The portfolio row exists only when at least one contract group was built.
            If contracts.Count > 0 Then
                ' The slide sum starts from an empty SlideResults, so the bounds come from the
                ' first contract. The margin sum skips contracts without margins and stays Nothing
                ' if none have any. Supported is taken from the first contract.
                Dim net As New GroupRow(contracts.Aggregate(New SlideResults(), Function(total, c) SlideResults.Sum(c.SlideResults, total)),
                                        contracts.Where(Function(c) c.MarginResults IsNot Nothing).Aggregate(CType(Nothing, MarginResults),
                                            Function(total, c) If(total Is Nothing, c.MarginResults, MarginResults.Sum(c.MarginResults, total))),
                                        contracts(0).Supported)
                ' At this point sources holds only contract rows. The net row is Future only when
                ' every one of them is Future; otherwise it is Option.
                sources.Add(New SlideRowSource With {
                    .Row = net, .UpdateID = "PortfolioNet", .SortValue = "0_Net",
                    .Header = ResourceManager.GetResourceString(Me.GetType(), "Net"),
                    .Results = net.SlideResults, .Margins = net.MarginResults,
                    .FutureOption = If(sources.All(Function(s) s.FutureOption = OptionsMath.FutureOptionType.Future), OptionsMath.FutureOptionType.Future, OptionsMath.FutureOptionType.Option)})
            End If
            ' Contract rows come first, then the net row when there is one.
            Return sources
        End Function
    End Class

End Namespace
