' Turns orders and positions into row arrays for the fills grid, and applies the view, grouping
' and sort that match the selected fill view type. SetView, the toolbar handlers and the row
' builders share the fields meFillViewType, meGeneralFilter, mblnRefreshing and the three column
' configs (plain, by position, by order). The same view-type split picks a column config in
' SetView and in tsbProperties_Click, and picks a sort order in tsbQuickSort_Click. The day filter
' in meGeneralFilter decides which orders and price levels become rows and which day's volume each
' row shows. UpdateFillBook chooses the order book, and GetViewDescription builds the title text
' that goes out through the ViewDescription event.
Imports DALLEDEX.Plugin
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Plugin.Attributes
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.FillBook

Namespace FillBook
Partial Public Class FillBookGrid
    Inherits ctlCoreBase
    Implements ISettings

#Region "Public Properties"


#End Region

#Region "Private Variables"
#End Region

#Region "Controls"
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Reads the sort directions from the layout that is showing now, switches to the layout named
    ''' after meFillViewType, then regroups and re-sorts the new layout with those directions.
    ''' Because the directions are read before SetGridLayout, a sort the user set on the old layout
    ''' carries over to the new one.
    ''' </summary>
    Private Sub SetView()
        ' Each Begin call here is matched by an End call in the Finally block, so an exception
        ' part-way through still ends the update and resumes layout.
        SuspendLayout()
        pgFills.BeginUpdate()
        pgFills.BeginSort()

        Try
            '-------------------------------------------------------------------------------------------------------------------
            'NOTES:
            'The Layout Should Determine The Sort Order If There Is A Sort Order
            'If The Sort Order Columns Are Not In The Layout, Use Defaults: Sort GroupObject Descending, then Sort Time (LastFillTime) Descending
            '-------------------------------------------------------------------------------------------------------------------
            Dim blnSharedLayout As Boolean = moDisplayConfig IsNot Nothing AndAlso moDisplayConfig.SharedLayout
            ' With a shared layout, the selected layout is synced first, so the sort directions
            ' read below reflect the shared state.
            If blnSharedLayout Then pgFills.SyncLayouts(pgFills.SelectedGridLayout)

            ' If no layout is selected yet, these stay None, because the block that reads them is
            ' skipped.
            Dim sortDirGroupObject As SortDirection = SortDirection.None
            Dim sortDirTime As SortDirection = SortDirection.None
            Dim sortDirVolume As SortDirection = SortDirection.None

            If (pgFills.SelectedGridLayout IsNot Nothing) Then
                Dim moColumn As GridColumn

                moColumn = pgFills.Columns("GroupObject")
                ' Switching from a layout whose name starts with "Position" to a view type that
                ' does not gives Descending, even if the user had sorted GroupObject ascending. An
                ' already sorted GroupObject column in a view that is not Position-prefixed also
                ' becomes Descending.
                If (moColumn IsNot Nothing AndAlso Not meFillViewType.ToString.StartsWith("Position") AndAlso (pgFills.SelectedGridLayoutName.StartsWith("Position") OrElse Not moColumn.SortDirection = SortDirection.None)) Then
                    sortDirGroupObject = SortDirection.Descending
                ElseIf (moColumn IsNot Nothing AndAlso meFillViewType.ToString.StartsWith("Position") AndAlso (Not pgFills.SelectedGridLayoutName.StartsWith("Position") OrElse Not moColumn.SortDirection = SortDirection.None)) Then
                    sortDirGroupObject = SortDirection.Ascending
                Else
                    ' This fallback is reached when GroupObject is missing from the layout, or
                    ' when it is unsorted and the view type and layout name agree on the
                    ' "Position" prefix. Either way the result ends up Descending.
                    If (moColumn IsNot Nothing AndAlso Not moColumn.SortDirection = SortDirection.None) Then
                        sortDirGroupObject = moColumn.SortDirection
                    Else
                        sortDirGroupObject = SortDirection.Descending
                    End If
                End If

                ' LastFillTime keeps the layout's own direction and defaults to Descending, as the
                ' NOTES describe.
                moColumn = pgFills.Columns("LastFillTime")
                If (moColumn IsNot Nothing AndAlso Not moColumn.SortDirection = SortDirection.None) Then
                    sortDirTime = moColumn.SortDirection
                Else
                    sortDirTime = SortDirection.Descending
                End If

                ' The Price column's direction is stored in sortDirVolume. Unlike the other two,
                ' its default is Ascending.
                moColumn = pgFills.Columns("Price")
                If (moColumn IsNot Nothing AndAlso Not moColumn.SortDirection = SortDirection.None) Then
                    sortDirVolume = moColumn.SortDirection
                Else
                    sortDirVolume = SortDirection.Ascending
                End If
            End If

            ' The layout is looked up by the enum's text, so each FillViewType value needs a
            ' layout with a matching name. The row filter is then cleared so that a filter from
            ' the old layout does not hide rows in the new one.
            pgFills.SetGridLayout(meFillViewType.ToString)
            pgFills.SetRowFilter(Nothing)

            If (pgFills.SelectedGridLayout IsNot Nothing) Then

                ' Existing grouping is removed before GroupColumn runs below, so groups from the
                ' previous view do not stack on the new one.
                pgFills.ClearGrouping()
                pgFills.GroupMode = GroupMode.SortAndMove

                ' Only the column config that matches the view family applies its column settings
                ' to the new layout.
                Select Case meFillViewType
                    Case FillViewType.FillsByPriceGrpByPosition, FillViewType.FillsAndLegFillsByPriceGrpByPosition
                        moColumnConfigGrpByPosition.SetLayoutColumns(pgFills.SelectedGridLayout.Columns)

                    Case FillViewType.FillsByPriceGrpByOrder, FillViewType.FillsAndLegFillsByPriceGrpByOrder
                        moColumnConfigGrpByOrder.SetLayoutColumns(pgFills.SelectedGridLayout.Columns)

                    Case Else
                        moColumnConfig.SetLayoutColumns(pgFills.SelectedGridLayout.Columns)
                End Select

                ' The columns are fetched again from the new layout, because the GridColumn read
                ' above belonged to the old one.
                Dim moColumnGrpObject As PerfGridColumn = pgFills.SelectedGridLayout.Columns("GroupObject")
                Dim moColumnTime As PerfGridColumn = pgFills.SelectedGridLayout.Columns("LastFillTime")
                Dim moColumnVolume As PerfGridColumn = pgFills.SelectedGridLayout.Columns("Price")

                If (moColumnGrpObject IsNot Nothing) Then
                    ' GroupObject is grouped and sorted with False as the last argument, and
                    ' LastFillTime and Price follow with True, in that order. This is the same
                    ' pattern tsbQuickSort_Click uses for its first and later sort calls.
                    pgFills.GroupColumn(moColumnGrpObject)
                    pgFills.SortColumn(moColumnGrpObject, sortDirGroupObject, False)
                End If

                If (moColumnTime IsNot Nothing) Then pgFills.SortColumn(moColumnTime, sortDirTime, True)
                If (moColumnVolume IsNot Nothing) Then pgFills.SortColumn(moColumnVolume, sortDirVolume, True)
            End If

            ' The check list, group tools and grid are refreshed only after the layout is
            ' complete, and then the description is raised.
            UpdateChkListDisplay()
            UpdateGroupTools()
            RefreshGrid()
            RaiseEvent ViewDescription(GetViewDescription)

        Catch ex As Exception
            ' Errors are logged and not rethrown, and the Finally block still ends the sort and
            ' update.
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            ' The End calls run in reverse order of the Begin calls.
            pgFills.EndSort()
            pgFills.EndUpdate()
            ResumeLayout()

            'Set Focus to the keyboard ticket (if turned on)
            If GlobalCore IsNot Nothing AndAlso GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                ' Focusing the first row is skipped when the grid has no visible rows.
                If pgFills.Rows.VisibleRows.Count > 0 Then pgFills.FocusFirstRow()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the property sheet for the display config and for the column config of the current
    ''' view family. The sheet only opens when the control sits on a frmCore; otherwise the handler
    ''' quietly exits.
    ''' </summary>
    Private Sub tsbProperties_Click(sender As Object, e As EventArgs) Handles tsbProperties.Click
        Try
            Dim frmCore = TryCast(ParentForm, frmCore)
            If (frmCore Is Nothing) Then Exit Sub

            ' The Select below replaces this starting value in every branch.
            Dim oColumnConfig As IConfigurable = moColumnConfig

            Select Case meFillViewType
                Case FillViewType.FillsByPriceGrpByPosition, FillViewType.FillsAndLegFillsByPriceGrpByPosition : oColumnConfig = moColumnConfigGrpByPosition
                Case FillViewType.FillsByPriceGrpByOrder, FillViewType.FillsAndLegFillsByPriceGrpByOrder : oColumnConfig = moColumnConfigGrpByOrder
                Case Else : oColumnConfig = moColumnConfig
            End Select

            'Display Our Properties
            frmCore.DisplayProperties(Sub(a)
                                          ' When the SharedLayout setting changes, SetView runs
                                          ' again so the layout sync takes effect at once. Other
                                          ' parameter changes do not rebuild the view.
                                          If (a.Parameter.ParamId = "SharedLayout") Then SetView()
                                      End Sub,
                                      tsTools.PointToScreen(tsbProperties.Bounds.Location),
                                      tsbProperties.Bounds.Size, pgFills, moDisplayConfig, oColumnConfig)
        Catch ex As Exception
            ' Errors are traced rather than shown, so a failed popup leaves the control unchanged.
            Tracing.ErrorTrace("frmOptionSheet::Sheet_Properties Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checking or unchecking the box re-runs the order book choice, which switches between the
    ''' selected account's book and the host's book.
    ''' </summary>
    Private Sub chkSelectedAccount_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelectedAccount.CheckedChanged
        UpdateFillBook()
    End Sub

    Private Sub tsbQuickSort_Click(sender As Object, e As EventArgs) Handles tsbQuickSort.Click
        'This quick sort button will sort the grid in the proper direction for
        'the current view.
        Dim poColumn As PerfGridColumn = Nothing

        ' Group-by-order views sort GroupObject descending, and group-by-position views sort it
        ' ascending; both then add Price and LegPrice ascending. Every other view sorts only by
        ' SubmitTime descending.
        Select Case meFillViewType
            Case FillViewType.FillsByPriceGrpByOrder, FillViewType.FillsAndLegFillsByPriceGrpByOrder
                pgFills.SortColumn(pgFills.Columns("GroupObject"), SortDirection.Descending, False)
                pgFills.SortColumn(pgFills.Columns("Price"), SortDirection.Ascending, True)
                pgFills.SortColumn(pgFills.Columns("LegPrice"), SortDirection.Ascending, True)

            Case FillViewType.FillsByPriceGrpByPosition, FillViewType.FillsAndLegFillsByPriceGrpByPosition
                pgFills.SortColumn(pgFills.Columns("GroupObject"), SortDirection.Ascending, False)
                pgFills.SortColumn(pgFills.Columns("Price"), SortDirection.Ascending, True)
                pgFills.SortColumn(pgFills.Columns("LegPrice"), SortDirection.Ascending, True)

            Case Else
                pgFills.SortColumn(pgFills.Columns("SubmitTime"), SortDirection.Descending, False)
        End Select

        ' The grid scrolls back to the top after the sort, but only when there are rows to show.
        If pgFills.Rows.VisibleRows.Count > 0 Then pgFills.ScrollToVerticalPosition(0)

    End Sub

    ''' <summary>
    ''' Locking turns off user sorting, column sizing, column dragging and the quick sort button
    ''' together. It also pins scrolling to the bottom row, and unlocking restores all of these.
    ''' </summary>
    Private Sub tscbLock_CheckedChanged(sender As Object, e As EventArgs) Handles tscbLock.CheckedChanged
        pgFills.AllowUserSorting = Not tscbLock.Checked
        pgFills.ColumnSizingEnabled = Not tscbLock.Checked
        pgFills.ColumnDragEnabled = Not tscbLock.Checked

        tsbQuickSort.Enabled = Not tscbLock.Checked

        If tscbLock.Checked Then
            pgFills.ScrollBehavior = ScrollBehavior.BottomLockToRow
        Else
            pgFills.ScrollBehavior = ScrollBehavior.None
        End If
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Sets Orderbook from one of three sources, in this order: the specific account if one is set,
    ''' else the selected account when the checkbox is on, else the host account data. It does
    ''' nothing when GlobalCore is missing.
    ''' </summary>
    Private Sub UpdateFillBook()

        If GlobalCore Is Nothing Then Exit Sub

        Try
            'Use the specified account value, then use the selected account value. Even through they are not
            'exposed at the same time, I defaulted to using the Specific account.
            If (moAccountSpecific IsNot Nothing) Then
                ' The reference check means Orderbook is only assigned when the specific account's
                ' book is a different object from the current one.
                If (Orderbook Is Nothing OrElse Not ReferenceEquals(Orderbook, moAccountSpecific.Orderbook)) Then Orderbook = moAccountSpecific.Orderbook
            Else
                ' Selecting on a Boolean expression means a checked box with no selected account
                ' still falls back to the host account data.
                Select Case chkSelectedAccount.Checked AndAlso GlobalCore.Account IsNot Nothing
                    Case True : Orderbook = GlobalCore.Account.Orderbook
                    Case False : Orderbook = GlobalCore.Host.AccountData.Orderbook
                End Select
            End If

            ' The description is raised after the book changes, because it includes AccountNumber.
            RaiseEvent ViewDescription(GetViewDescription)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


    ''' <summary>
    ''' Returns the unchecked text of the current tab drop-down item. It returns an empty string
    ''' when there is no item or when reading it throws.
    ''' </summary>
    Public Function GetTabDisplay() As String
        Try
            Dim tabDisplay As String = ""
            If ddTabs.DropDownItem IsNot Nothing Then tabDisplay = ddTabs.DropDownItem.TextUnChecked
            Return tabDisplay
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins the tab text, the localized "Fills" resource and the account number with " - ". For
    ''' example, tab "Main", resource text "Fills" and account "123" give "Main - Fills - 123". With
    ''' no account it gives "Main - Fills".
    ''' </summary>
    Private Function GetViewDescription() As String
        Try
            Dim strParentName As String = GetTabDisplay()
            Dim strAccount As String = AccountNumber
            Dim strFills As String = GetResourceString(Me.GetType(), "Fills")

            ' In VB a Nothing string compares equal to "", so a missing account number also takes
            ' the short two-part form.
            If Not strAccount = "" Then
                Return String.Format("{0} - {1} - {2}", strParentName, strFills, strAccount)
            Else
                Return String.Format("{0} - {1}", strParentName, strFills)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Builds one row for each price level in the order's aggregate list, skipping levels with no
    ''' volume for the active day filter. Each row's ID pairs the order's UniqueID with the price as
    ''' a Double. For example, fills at 100.25 and 100.5 give two rows with IDs (id, 100.25) and
    ''' (id, 100.5).
    ''' </summary>
    Private Function GetArraysFromOrder(ByVal poOrder As Order) As List(Of Object())
        Dim objectArrayList As New List(Of Object())

        Try
            If poOrder Is Nothing OrElse IsOrderFiltered(poOrder) Then Return objectArrayList
            Dim dtHighlight As DateTime = DateTime.MinValue
            ' During a refresh, or when highlighting is off, rows get DateTime.MinValue. Otherwise
            ' they get a time one second in the future.
            If (Not mblnRefreshing AndAlso GlobalCore.Settings.FillsSettings.HighlightChanges) Then dtHighlight = HighResolutionDateTime.Now.AddSeconds(1)

            For Each oTradeAggregateKVP As KeyValuePair(Of Price, TradeAggregate) In poOrder.Trades.AggregateList
                If (IsTradeAggregateFiltered(oTradeAggregateKVP.Value)) Then Continue For

                Dim dblPrice As Double = CDbl(oTradeAggregateKVP.Value.Price.DecimalValue)
                Dim oID As Tuple(Of String, Double) = New Tuple(Of String, Double)(poOrder.UniqueID, dblPrice)

                ' The array is positional and has 31 entries, matching the arrays from
                ' GetArraysByPriceFromPosition. Here the twelfth entry is a FillGroup, whereas
                ' there it is an account/market pair. The last four entries are left as Nothing
                ' here, while position rows fill them with average values.
                Dim oFillDisplayFields() As Object =
                    {oID,
                     poOrder.Display.Account,
                     poOrder.Display.AccountID,
                     poOrder.Display.AccountNumber,
                     poOrder.BuySell,
                     poOrder.Display.ContractID,
                     poOrder.Display.ExchangeID,
                     poOrder.Display.Firm,
                     poOrder.Market,
                     dtHighlight,
                     poOrder.TotalFillVolume,
                     New FillGroup(poOrder.UniqueID, oTradeAggregateKVP.Value.LastTime.LocalDate),
                     oTradeAggregateKVP.Value.FirstTime.LocalDate,
                     oTradeAggregateKVP.Value.LastTime.LocalDate,
                     Nothing,
                     poOrder.UniqueID,
                     oTradeAggregateKVP.Value.OrderChecked1,
                     oTradeAggregateKVP.Value.OrderChecked2,
                     oTradeAggregateKVP.Value.TradeChecked1,
                     oTradeAggregateKVP.Value.TradeChecked2,
                     oTradeAggregateKVP.Value,
                     CreateFillVolume(oTradeAggregateKVP.Value),
                     poOrder.Display.SubmitTime.LocalDate,
                     poOrder.PriceType,
                     poOrder.TagRelationID,
                     poOrder.Display.Tag,
                     oTradeAggregateKVP.Value.Price.ToDisplay(oTradeAggregateKVP.Value.Market),
                     Nothing, Nothing, Nothing, Nothing}

                objectArrayList.Add(oFillDisplayFields)
            Next

            Return objectArrayList

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
            ' Callers get an empty list for a null or filtered order and after an exception.
            Return New List(Of Object())
        End Try
    End Function

    ''' <summary>
    ''' Uses the same day split as IsTradeAggregateFiltered, so the volume display shown matches the
    ''' volume that decided whether the row appears.
    ''' </summary>
    Private Function CreateFillVolume(tradeaggregate As TradeAggregate) As FillVolume
        Dim rVal As FillVolume = Nothing
        ' Only CurrentDay, CurrentDayNoPit and PreviousDay pick a day-specific display. Every
        ' other filter uses the full display.
        Select Case meGeneralFilter
            Case DayFilterType.CurrentDay, DayFilterType.CurrentDayNoPit : rVal = New FillVolume(tradeaggregate.Price, tradeaggregate.DisplayCurrentDay)
            Case DayFilterType.PreviousDay : rVal = New FillVolume(tradeaggregate.Price, tradeaggregate.DisplayPreviousDay)
            Case Else : rVal = New FillVolume(tradeaggregate.Price, tradeaggregate.Display)
        End Select
        Return rVal
    End Function


    ''' <summary>
    ''' True means the order is excluded. CurrentDayNoPit uses the same current-day test as
    ''' CurrentDay.
    ''' </summary>
    Private Function IsTradeDateFiltered(order As Order) As Boolean
        Dim bFiltered As Boolean = False

        Select Case meGeneralFilter
            Case DayFilterType.CurrentDay, DayFilterType.CurrentDayNoPit : bFiltered = Not order.IsCurrentDayOrder
            Case DayFilterType.PreviousDay : bFiltered = Not order.IsPreviousDayOrder
            Case Else : bFiltered = False
        End Select

        Return bFiltered
    End Function

    ''' <summary>
    ''' Only CurrentDayNoPit drops orders by price type, and it drops those whose PriceType is
    ''' Limit.
    ''' </summary>
    Private Function IsPriceTypeFiltered(order As Order) As Boolean
        Dim bFiltered As Boolean = False

        Select Case meGeneralFilter
            Case DayFilterType.CurrentDayNoPit : bFiltered = (order.PriceType = PriceType.Limit)
            Case Else : bFiltered = False
        End Select

        Return bFiltered
    End Function

    ''' <summary>
    ''' An order with zero total fill volume is excluded under every day filter.
    ''' </summary>
    Private Function IsTotalFillVolumeFitered(order As Order) As Boolean
        Dim bRet As Boolean = False
        bRet = (order.TotalFillVolume = 0)
        Return bRet
    End Function

    ''' <summary>
    ''' A null order counts as not filtered. OrElse stops at the first test that excludes the order,
    ''' so the zero-volume check runs first.
    ''' </summary>
    Private Function IsOrderFiltered(order As Order) As Boolean
        Dim bFiltered As Boolean = False

        If order IsNot Nothing Then
            bFiltered = IsTotalFillVolumeFitered(order) OrElse
            IsPriceTypeFiltered(order) OrElse
            IsTradeDateFiltered(order)
        End If

        Return bFiltered
    End Function

    ''' <summary>
    ''' Excludes a price level when its volume for the active day is zero. For example, under
    ''' PreviousDay, a level with VolumePreviousDay 0 and Volume 5 is excluded, while under
    ''' AllDays-style filters it stays.
    ''' </summary>
    Private Function IsTradeAggregateFiltered(tradeaggregate As TradeAggregate) As Boolean
        Dim bFiltered As Boolean = False

        Select Case meGeneralFilter
            Case DayFilterType.CurrentDay, DayFilterType.CurrentDayNoPit : If tradeaggregate.VolumeCurrentDay = 0 Then Return True
            Case DayFilterType.PreviousDay : If tradeaggregate.VolumePreviousDay = 0 Then Return True
            Case Else : If tradeaggregate.Volume = 0 Then Return True
        End Select

        Return bFiltered
    End Function

    ''' <summary>
    ''' Merges the fills of all unfiltered orders in the position into one row per side and price,
    ''' and optionally adds leg rows per market, side and price. For example, two buy orders that
    ''' both filled at 100 become a single buy row at 100 that combines both aggregates.
    ''' </summary>
    Private Function GetArraysByPriceFromPosition(poPosition As Position, pbIncludeLegs As Boolean) As List(Of Object())
        Dim rValList As New List(Of Object())
        Try
            If poPosition Is Nothing Then Return rValList

            Dim dtHighlight As DateTime = DateTime.MinValue
            If (Not mblnRefreshing AndAlso GlobalCore.Settings.FillsSettings.HighlightChanges) Then dtHighlight = HighResolutionDateTime.Now.AddSeconds(1)


            ' Tuple keys compare by their parts, so merging depends on how BuySell and Price
            ' compare for equality.
            Dim rDictMainAggregate As New Dictionary(Of Tuple(Of BuySell, Price), PositionFillsByPrice)

            ' Leg keys add the leg's market ID, so the same side and price on different leg
            ' markets stay as separate rows.
            Dim rDictLegAggregate As New Dictionary(Of Tuple(Of String, BuySell, Price), PositionFillsByPrice)

            For Each poOrder As Order In poPosition.Orders
                If IsOrderFiltered(poOrder) Then Continue For

                For Each oTradeAggregateKVP As KeyValuePair(Of Price, TradeAggregate) In poOrder.Trades.AggregateList
                    If (IsTradeAggregateFiltered(oTradeAggregateKVP.Value)) Then Continue For

                    Dim tmpAggregate As PositionFillsByPrice = Nothing
                    If Not rDictMainAggregate.TryGetValue(New Tuple(Of BuySell, Price)(poOrder.BuySell, oTradeAggregateKVP.Value.Price), tmpAggregate) Then
                        ' A new bucket takes its account and market from the first order that
                        ' reaches this side and price, and uses the account board's average price
                        ' precision.
                        tmpAggregate = New PositionFillsByPrice(poOrder.Account, poOrder.Market, oTradeAggregateKVP.Value.Price, poOrder.BuySell, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision)
                        rDictMainAggregate.Add(New Tuple(Of BuySell, Price)(poOrder.BuySell, oTradeAggregateKVP.Value.Price), tmpAggregate)
                    End If

                    tmpAggregate.Aggregate(oTradeAggregateKVP.Value)
                Next

                ' Buy and sell leg aggregates go into the same dictionary, and the BuySell in the
                ' key keeps them apart.
                If (pbIncludeLegs) Then
                    For Each oTradeAggregateKVP As KeyValuePair(Of (String, Price), TradeAggregate) In poOrder.Trades.BuyLegAggregateList
                        If (IsTradeAggregateFiltered(oTradeAggregateKVP.Value)) Then Continue For

                        Dim tmpAggregate As PositionFillsByPrice = Nothing
                        ' The key uses the leg aggregate's own market and side, not the parent
                        ' order's.
                        If Not rDictLegAggregate.TryGetValue(New Tuple(Of String, BuySell, Price)(oTradeAggregateKVP.Value.Market.MarketID, oTradeAggregateKVP.Value.BuySell, oTradeAggregateKVP.Value.Price), tmpAggregate) Then
                            tmpAggregate = New PositionFillsByPrice(poOrder.Account, oTradeAggregateKVP.Value.Market, oTradeAggregateKVP.Value.Price, oTradeAggregateKVP.Value.BuySell, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision)
                            rDictLegAggregate.Add(New Tuple(Of String, BuySell, Price)(oTradeAggregateKVP.Value.Market.MarketID, oTradeAggregateKVP.Value.BuySell, oTradeAggregateKVP.Value.Price), tmpAggregate)
                        End If

                        tmpAggregate.Aggregate(oTradeAggregateKVP.Value)
                    Next

                    For Each oTradeAggregateKVP As KeyValuePair(Of (String, Price), TradeAggregate) In poOrder.Trades.SellLegAggregateList
                        If (IsTradeAggregateFiltered(oTradeAggregateKVP.Value)) Then Continue For

                        Dim tmpAggregate As PositionFillsByPrice = Nothing
                        If Not rDictLegAggregate.TryGetValue(New Tuple(Of String, BuySell, Price)(oTradeAggregateKVP.Value.Market.MarketID, oTradeAggregateKVP.Value.BuySell, oTradeAggregateKVP.Value.Price), tmpAggregate) Then
                            tmpAggregate = New PositionFillsByPrice(poOrder.Account, oTradeAggregateKVP.Value.Market, oTradeAggregateKVP.Value.Price, oTradeAggregateKVP.Value.BuySell, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision)
                            rDictLegAggregate.Add(New Tuple(Of String, BuySell, Price)(oTradeAggregateKVP.Value.Market.MarketID, oTradeAggregateKVP.Value.BuySell, oTradeAggregateKVP.Value.Price), tmpAggregate)
                        End If

                        tmpAggregate.Aggregate(oTradeAggregateKVP.Value)
                    Next

                End If
            Next

            Dim oPrice As Price = Nothing
            ' One ID variable is reused for every row and replaced with a new Tuple each time, so
            ' rows do not share an ID object.
            Dim oID As Tuple(Of Account, Market, BuySell, Decimal)

            ' Main rows take their average fields from the position that was passed in.
            For Each poTradeAggregate As PositionFillsByPrice In rDictMainAggregate.Values
                Dim tradeaggregate As TradeAggregate = poTradeAggregate.TradeAggregate

                Dim accountmarket As (DALLEDEX.APIPlus.Account, DALLEDEX.APIPlus.Market) = (tradeaggregate.Account, tradeaggregate.Market)

                ' The ID is (account, market, side, price as Decimal), which is unique per row
                ' within this dictionary.
                oID = New Tuple(Of Account, Market, BuySell, Decimal)(tradeaggregate.Account, tradeaggregate.Market, tradeaggregate.BuySell, CDec(tradeaggregate.Price))

                Dim oFillDisplayFields() As Object =
                    {oID,
                     tradeaggregate.Account.AccountName,
                     tradeaggregate.Account.AccountID,
                     tradeaggregate.Account.AccountNumber,
                     tradeaggregate.BuySell,
                     tradeaggregate.Market.Contract.ContractID,
                     tradeaggregate.Market.Exchange.ExchangeID,
                     tradeaggregate.Account.Firm,
                     tradeaggregate.Market,
                     dtHighlight,
                     tradeaggregate.Volume, accountmarket,
                     tradeaggregate.FirstTime.LocalDate,
                     tradeaggregate.LastTime.LocalDate,
                     Nothing,
                     "",
                     tradeaggregate.OrderChecked1,
                     tradeaggregate.OrderChecked2,
                     tradeaggregate.TradeChecked1,
                     tradeaggregate.TradeChecked2,
                     poTradeAggregate.TradeAggregate,
                     CreateFillVolume(poTradeAggregate.TradeAggregate),
                     Nothing, Nothing, Nothing, Nothing, tradeaggregate.Price,
                     poPosition.Display.AverageNet, poPosition.Display.AveragePrice, poPosition.Display.AverageLongPrice, poPosition.Display.AverageShortPrice}

                rValList.Add(oFillDisplayFields)

                tradeaggregate = Nothing
            Next

            ' Leg rows look up the account's position in the leg market. If there is none, the
            ' average net stays 0 and the average prices stay Nothing.
            For Each poTradeAggregate As PositionFillsByPrice In rDictLegAggregate.Values
                Dim nAvgNet As Integer = 0
                Dim nAvgPrice As Price?, nAvgLongPrice As Price?, nAvgShortPrice As Price?
                Dim oPosition As Position = poTradeAggregate.Account.Positions(poTradeAggregate.TradeAggregate.Market)
                If oPosition IsNot Nothing Then
                    nAvgNet = oPosition.Display.AverageNet
                    nAvgPrice = oPosition.Display.AverageOpenPrice
                    nAvgLongPrice = oPosition.Display.AverageLongPrice
                    nAvgShortPrice = oPosition.Display.AverageShortPrice
                End If

                Dim tradeaggregate As TradeAggregate = poTradeAggregate.TradeAggregate


                Dim accountmarket As (DALLEDEX.APIPlus.Account, DALLEDEX.APIPlus.Market) = (tradeaggregate.Account, tradeaggregate.Market)

                oID = New Tuple(Of Account, Market, BuySell, Decimal)(tradeaggregate.Account, tradeaggregate.Market, tradeaggregate.BuySell, CDec(tradeaggregate.Price))

                Dim oFillDisplayFields() As Object =
                    {oID,
                     tradeaggregate.Account.AccountName,
                     tradeaggregate.Account.AccountID,
                     tradeaggregate.Account.AccountNumber,
                     tradeaggregate.BuySell,
                     tradeaggregate.Market.Contract.ContractID,
                     tradeaggregate.Market.Exchange.ExchangeID,
                     tradeaggregate.Account.Firm,
                     tradeaggregate.Market,
                     dtHighlight,
                     tradeaggregate.Volume, accountmarket,
                     tradeaggregate.FirstTime.LocalDate,
                     tradeaggregate.LastTime.LocalDate,
                     Nothing,
                     "",
                     tradeaggregate.OrderChecked1,
                     tradeaggregate.OrderChecked2,
                     tradeaggregate.TradeChecked1,
                     tradeaggregate.TradeChecked2,
                     poTradeAggregate.TradeAggregate,
                     CreateFillVolume(poTradeAggregate.TradeAggregate),
                     Nothing, Nothing, Nothing, Nothing, tradeaggregate.Price,
                     nAvgNet, nAvgPrice, nAvgLongPrice, nAvgShortPrice}

                rValList.Add(oFillDisplayFields)

                tradeaggregate = Nothing
            Next

            ' All main rows come before all leg rows. Within each group the order follows
            ' dictionary enumeration, so the grid's sort decides what the user sees.
            Return rValList

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
            ' As with GetArraysFromOrder, this returns an empty list for a null position and
            ' on an exception.
            Return New List(Of Object())
        End Try
    End Function

#End Region

End Class

End Namespace
