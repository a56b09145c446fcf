' Keeps a fills grid in step with orderbook events. Each orderbook handler sends its data to a
' routine that picks a row builder by the current view type: price buckets per order, price
' buckets for a whole position, or the default per-order rows. The built arrays are pushed into
' pgFills with AddRow or RemoveRow, mostly inside BeginBatchUpdate and EndBatchUpdate. Each
' array's first element is a key tuple, and its ToString is the row identifier used for removal.
' Filter dropdowns change the filter fields and then either re-run the row filter or rebuild the
' grid. LoadSettings restores layout, filters and view type from XML, and it must set
' meFillViewType before calling SetView and UpdateFillBook.
#Region " Imports "

Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.Settings
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.Settings
#End Region

Namespace FillBook

    Partial Public Class FillBookGrid : Inherits ctlCoreBase
        Implements ISettings

#Region "Private Member Variables"

        ' Filters

        ' If we are refreshing the grid (rebuilding it entirely), we don't want to trigger any highlighting
#End Region

#Region "Controls"

#End Region

#Region "Methods"

        ''' <summary>
        ''' Gets an array per price aggregate of the order's fills, optionally including leg fills.
        ''' </summary>
        ''' <param name="poOrder">The order.</param>
        ''' <param name="pbIncludeLegs">Whether leg fills are included.</param>
        Private Function GetArraysByPriceFromOrder(ByVal poOrder As Order, ByVal pbIncludeLegs As Boolean) As List(Of Object())

            ' The result starts empty and stays empty when the order is null, is filtered out, or
            ' has no unfiltered aggregates.
            Dim rData As New List(Of Object())
            Try
                ' A filtered order produces no rows at all, so the callers add nothing for it and
                ' remove nothing for it.
                If poOrder Is Nothing OrElse IsOrderFiltered(poOrder) Then Return rData
                Dim ndtmNow As DateTime = DateTime.MinValue
                ' ndtmNow fills element 9 of every row. It stays DateTime.MinValue while the grid
                ' is being rebuilt or when the HighlightChanges setting is off. Otherwise it is
                ' one second past now, so rows built at 10:00:00 carry 10:00:01.
                If Not mblnRefreshing AndAlso GlobalCore.Settings.FillsSettings.HighlightChanges Then ndtmNow = HighResolutionDateTime.Now.AddSeconds(1)
                ' Direct fills are bucketed by side and price. Leg fills are bucketed by market
                ' ID, side and price, so equal prices on different leg markets stay in separate
                ' buckets.
                Dim tempDict As New Dictionary(Of Tuple(Of BuySell, Price), OrderFillsByPrice)
                Dim tempLegDict As New Dictionary(Of Tuple(Of String, BuySell, Price), OrderFillsByPrice)
                ' Direct Fills
                For Each oAggregate In poOrder.Trades.AggregateList
                    ' Aggregates rejected by the trade filter are skipped, so they add no volume
                    ' to any bucket.
                    If Not IsTradeAggregateFiltered(oAggregate.Value) Then

                        Dim TradesByPrice As OrderFillsByPrice = Nothing

                        ' The key uses the order's side, not the aggregate's side, so all direct
                        ' aggregates at one price share a bucket. For example, two aggregates at
                        ' 100.25 produce a single OrderFillsByPrice holding both.
                        If Not tempDict.TryGetValue(New Tuple(Of BuySell, Price)(poOrder.BuySell, oAggregate.Value.Price), TradesByPrice) Then
                            With poOrder
                                ' The first aggregate seen at a price creates the bucket on the
                                ' order's market. The average price precision comes from the
                                ' account board settings.
                                TradesByPrice = New OrderFillsByPrice(poOrder, poOrder.Market, oAggregate.Value.Price, oAggregate.Value.BuySell, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision)
                                tempDict.Add(New Tuple(Of BuySell, Price)(poOrder.BuySell, oAggregate.Value.Price), TradesByPrice)
                            End With
                        End If

                        ' Every unfiltered aggregate, whether it created the bucket or found an
                        ' existing one, is folded into that bucket.
                        TradesByPrice.Aggregate(oAggregate.Value)
                    End If
                Next

                ' Leg buckets are built only when the caller passes True, which the handlers do
                ' for the two FillsAndLegFills view types.
                If pbIncludeLegs Then

                    ' Legs
                    For Each oAggregate In poOrder.Trades.BuyLegAggregateList
                        If Not IsTradeAggregateFiltered(oAggregate.Value) Then

                            Dim TradesByPrice As OrderFillsByPrice = Nothing

                            ' Leg keys take the side from the leg aggregate itself, together with
                            ' that leg's market ID.
                            If Not tempLegDict.TryGetValue(New Tuple(Of String, BuySell, Price)(oAggregate.Value.Market.MarketID, oAggregate.Value.BuySell, oAggregate.Value.Price), TradesByPrice) Then
                                With poOrder
                                    ' We need to create a new TradesByPrice to hold the info
                                    TradesByPrice = New OrderFillsByPrice(poOrder, oAggregate.Value.Market, oAggregate.Value.Price, oAggregate.Value.BuySell, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision)
                                    tempLegDict.Add(New Tuple(Of String, BuySell, Price)(oAggregate.Value.Market.MarketID, oAggregate.Value.BuySell, oAggregate.Value.Price), TradesByPrice)
                                End With
                            End If

                            TradesByPrice.Aggregate(oAggregate.Value)
                        End If
                    Next

                    ' Sell legs share tempLegDict with buy legs. Because side is part of the key,
                    ' a buy and a sell at the same market and price still get separate buckets.
                    For Each oAggregate In poOrder.Trades.SellLegAggregateList
                        If Not IsTradeAggregateFiltered(oAggregate.Value) Then

                            Dim TradesByPrice As OrderFillsByPrice = Nothing

                            If Not tempLegDict.TryGetValue(New Tuple(Of String, BuySell, Price)(oAggregate.Value.Market.MarketID, oAggregate.Value.BuySell, oAggregate.Value.Price), TradesByPrice) Then
                                With poOrder
                                    ' We need to create a new TradesByPrice to hold the info
                                    TradesByPrice = New OrderFillsByPrice(poOrder, oAggregate.Value.Market, oAggregate.Value.Price, oAggregate.Value.BuySell, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision)
                                    tempLegDict.Add(New Tuple(Of String, BuySell, Price)(oAggregate.Value.Market.MarketID, oAggregate.Value.BuySell, oAggregate.Value.Price), TradesByPrice)
                                End With
                            End If

                            TradesByPrice.Aggregate(oAggregate.Value)
                        End If
                    Next
                End If

                ' Each direct bucket becomes exactly one row.
                For Each trade In tempDict.Values
                    Dim odt As DateTime = trade.Order.Trades.FirstFillTime.LocalDate
                    Dim ldt As DateTime = trade.Order.Trades.LastFillTime.LocalDate
                    ' The "u" format is the sortable universal pattern, and the text is built from
                    ' the whole order's last fill time plus its UniqueID. Sorting on this string
                    ' therefore orders rows by last fill, with ties broken by order ID.
                    Dim ddt As String = ldt.ToString("u") & "_" & trade.Order.UniqueID
                    ' The key is (order ID, order side, price). Its string form, such as "(id,
                    ' Buy, price)", is the identifier RemoveRow is later given, so the key's parts
                    ' must stay the same between add and remove.
                    Dim oKey As New Tuple(Of String, BuySell, Price)(trade.Order.UniqueID, trade.Order.BuySell, trade.TradeAggregate.Price)
                    With trade.TradeAggregate
                        ' Each row has 31 elements. Key at 0, ndtmNow at 9, volume at 10, sort
                        ' text at 11, trade date at 14, aggregate at 20, fill volume at 21, submit
                        ' time at 22, price type at 23, price at 26; the Nothing entries are empty
                        ' columns.
                        rData.Add(New Object() {oKey,
                                                .Account.AccountName,
                                                .Account.AccountID,
                                                .Account.AccountNumber,
                                                .BuySell,
                                                .Market.Contract.ContractID,
                                                .Market.Exchange.ExchangeID,
                                                .Account.Firm,
                                                .Market,
                                                ndtmNow,
                                                .Volume,
                                                ddt,
                                                .FirstTime.LocalDate,
                                                .LastTime.LocalDate,
                                                trade.Order.TradeDate,
                                                trade.Order.UniqueID,
                                                .OrderChecked1,
                                                .OrderChecked2,
                                                .TradeChecked1,
                                                .TradeChecked2,
                                                trade.TradeAggregate,
                                                CreateFillVolume(trade.TradeAggregate),
                                                trade.Order.Display.SubmitTime.LocalDate,
                                                trade.Order.PriceType,
                                                Nothing,
                                                Nothing,
                                                .Price,
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                Nothing})
                    End With
                Next

                ' Leg rows use the same 31-element layout but leave trade date (14) and price type
                ' (23) as Nothing. The submit time is taken from the parent order.
                For Each trade In tempLegDict.Values
                    With trade.TradeAggregate
                        Dim odt As DateTime = trade.Order.Trades.FirstFillTime.LocalDate
                        Dim ldt As DateTime = trade.Order.Trades.LastFillTime.LocalDate
                        Dim ddt As String = ldt.ToString("u") & "_" & trade.Order.UniqueID
                        ' The leg key is a four-part tuple that adds the market ID. Its string
                        ' therefore never equals a direct-fill key, and the same price on two leg
                        ' markets yields two rows.
                        Dim oKey As New Tuple(Of String, String, BuySell, Price)(trade.Order.UniqueID, trade.TradeAggregate.Market.MarketID, trade.TradeAggregate.BuySell, .Price)

                        rData.Add(New Object() {oKey,
                                                .Account.AccountName,
                                                .Account.AccountID,
                                                .Account.AccountNumber,
                                                .BuySell,
                                                .Market.Contract.ContractID,
                                                .Market.Exchange.ExchangeID,
                                                .Account.Firm,
                                                .Market,
                                                ndtmNow,
                                                .Volume,
                                                ddt,
                                                .FirstTime.LocalDate,
                                                .LastTime.LocalDate,
                                                Nothing,
                                                trade.Order.UniqueID,
                                                .OrderChecked1,
                                                .OrderChecked2,
                                                .TradeChecked1,
                                                .TradeChecked2,
                                                trade.TradeAggregate,
                                                CreateFillVolume(trade.TradeAggregate),
                                                poOrder.Display.SubmitTime.LocalDate,
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                .Price,
                                                Nothing,
                                                Nothing,
                                                Nothing,
                                                Nothing})
                    End With
                Next

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
                ' On any exception the error is traced and an empty list is returned instead of
                ' the partly built list.
                Return New List(Of Object())
            End Try

            Return rData

        End Function
#End Region

#Region "T4.APIPlus.Orderbook Event Handlers"

        ''' <summary>
        ''' The OrderAdded method is responsible for displaying any new orders on the FillsBook based
        ''' on active filters.
        ''' </summary>
        Private Sub OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

            ' A null or empty update list does nothing; otherwise every batch begin is matched by
            ' the end in Finally, even when a builder throws.
            If poOrders IsNot Nothing AndAlso poOrders.Count > 0 Then
                Try

                    pgFills.BeginBatchUpdate()

                    ' If the parent call is utilizing an updatelist, for example a initial load of the grid
                    ' we must set mblnRefreshing to true if we do not want any highlighting to occur
                    Select Case meFillViewType
                        ' In order-grouped price views, each order in the list is rebuilt into its
                        ' price buckets. Leg buckets are included only for the FillsAndLegFills
                        ' variant.
                        Case FillViewType.FillsByPriceGrpByOrder,
                             FillViewType.FillsAndLegFillsByPriceGrpByOrder
                            For Each oOrder As Order In poOrders
                                For Each oData As Object() In GetArraysByPriceFromOrder(oOrder, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByOrder)
                                    pgFills.AddRow(oData)
                                Next
                            Next
                        ' Position views rebuild every row of the whole position once, so the
                        ' order list only decides whether this runs at all.
                        Case FillViewType.FillsAndLegFillsByPriceGrpByPosition,
                             FillViewType.FillsByPriceGrpByPosition
                            For Each oData As Object() In GetArraysByPriceFromPosition(poPosition, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition)
                                pgFills.AddRow(oData)
                            Next
                        Case Else
                            ' The remaining view types add rows order by order using
                            ' GetArraysFromOrder.
                            For Each oOrder As Order In poOrders
                                For Each oData As Object() In GetArraysFromOrder(oOrder)
                                    pgFills.AddRow(oData)
                                Next
                            Next
                    End Select

                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    pgFills.EndBatchUpdate()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The OrderRemoved routine is responsible for removing any orders from the FillsBook
        ''' </summary>
        Private Sub OrderRemoved(ByVal poPostion As Position, ByVal poOrders As OrderList.UpdateList)
            ' Removal recomputes the same arrays used for adding and removes each one by the
            ' string of its key. Only rows that can still be rebuilt from the order's current
            ' state are removed.
            If Not poOrders Is Nothing AndAlso poOrders.Count > 0 Then
                Try

                    Select Case meFillViewType
                        Case FillViewType.FillsByPriceGrpByOrder,
                             FillViewType.FillsAndLegFillsByPriceGrpByOrder
                            For Each oOrder As Order In poOrders
                                For Each oData As Object() In GetArraysByPriceFromOrder(oOrder, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByOrder)
                                    ' oData(0) is the key tuple, and ToString gives the row
                                    ' identifier.
                                    pgFills.RemoveRow(oData(0).ToString)
                                Next
                            Next
                        Case FillViewType.FillsAndLegFillsByPriceGrpByPosition,
                             FillViewType.FillsByPriceGrpByPosition
                            ' In position views, every row the position currently yields is
                            ' removed.
                            For Each oData As Object() In GetArraysByPriceFromPosition(poPostion, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition)
                                pgFills.RemoveRow(oData(0).ToString)
                            Next
                        Case Else
                            For Each poOrder As Order In poOrders
                                For Each oData As Object() In GetArraysFromOrder(poOrder)
                                    pgFills.RemoveRow(oData(0).ToString)
                                Next
                            Next
                    End Select


                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' This overload serves the order-grouped price views and the default views. Position views
        ''' are routed to the overload that takes a Position.
        ''' </summary>
        Private Sub OrderUpdate(ByVal poOrders As OrderList.UpdateList)
            If Not poOrders Is Nothing AndAlso poOrders.Count > 0 Then
                Try

                    ' Any open cell edit is ended before rows are rewritten, then the batch update
                    ' starts.
                    pgFills.EndGridEdit(False)
                    pgFills.BeginBatchUpdate()
                    Select Case meFillViewType
                        ' Position views do nothing in this overload. moOrderbook_OrderUpdate
                        ' sends them to the position overload, and moOrderbook_OrderPerformance
                        ' skips them.
                        Case FillViewType.FillsByPriceGrpByPosition,
                             FillViewType.FillsAndLegFillsByPriceGrpByPosition
                        Case FillViewType.FillsByPriceGrpByOrder,
                             FillViewType.FillsAndLegFillsByPriceGrpByOrder
                            ' Updated orders are rebuilt and passed to AddRow with the same keys
                            ' as when they were first added.
                            For Each oOrder As Order In poOrders
                                For Each oData As Object() In GetArraysByPriceFromOrder(oOrder, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByOrder)
                                    pgFills.AddRow(oData)
                                Next
                            Next
                        Case Else
                            For Each oOrder As Order In poOrders
                                For Each oData As Object() In GetArraysFromOrder(oOrder)
                                    pgFills.AddRow(oData)
                                Next
                            Next

                    End Select

                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    pgFills.EndBatchUpdate()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Only the two position views act here; every other view type falls through the Select and
        ''' does nothing.
        ''' </summary>
        Private Sub OrderUpdate(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
            If Not poOrders Is Nothing AndAlso poOrders.Count > 0 Then
                Try
                    pgFills.EndGridEdit(False)
                    pgFills.BeginBatchUpdate()
                    Select Case meFillViewType
                        Case FillViewType.FillsByPriceGrpByPosition,
                             FillViewType.FillsAndLegFillsByPriceGrpByPosition
                            ' All rows for the position are rebuilt, however many orders changed.
                            For Each oData In GetArraysByPriceFromPosition(poPosition, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition)
                                pgFills.AddRow(oData)
                            Next
                    End Select
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    pgFills.EndBatchUpdate()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' This runs for both direct fills and leg fills. The trade itself is not used; rows are
        ''' recomputed from the order's aggregated fills.
        ''' </summary>
        Private Sub OrderFill(ByVal poPosition As Position, ByVal poOrder As Order)
            ' The batch begins before the Try, and Finally ends it whatever path the Select takes.
            pgFills.BeginBatchUpdate()
            Try
            Select Case meFillViewType
                Case FillViewType.FillsByPriceGrpByOrder,
                     FillViewType.FillsAndLegFillsByPriceGrpByOrder
                    ' Order-based views need an order; a null order adds nothing here.
                    If Not poOrder Is Nothing Then
                        For Each oData In GetArraysByPriceFromOrder(poOrder, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByOrder)
                            pgFills.AddRow(oData)
                        Next
                    End If
                Case FillViewType.FillsByPriceGrpByPosition,
                     FillViewType.FillsAndLegFillsByPriceGrpByPosition
                    ' Position views rebuild from the position and do not look at poOrder.
                    For Each oData In GetArraysByPriceFromPosition(poPosition, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition)
                        pgFills.AddRow(oData)
                    Next
                Case Else
                    If Not poOrder Is Nothing Then
                        For Each oData In GetArraysFromOrder(poOrder)
                            pgFills.AddRow(oData)
                        Next
                    End If
            End Select
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                pgFills.EndBatchUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' This will process the OrderAdded event from the Orderbook.  This will
        ''' receive a list of added orders.
        ''' </summary>
        Private Sub moOrderbook_Added(ByVal poPosition As Position,
                                      ByVal poOrders As OrderList.UpdateList) Handles moOrderbook.OrderAdded
            ' Added orders go straight to OrderAdded with the position and update list unchanged.
            OrderAdded(poPosition, poOrders)
        End Sub

        ''' <summary>
        ''' This will process the OrderRemoved event from the Orderbook.  This will
        ''' receive a list of removed orders.
        ''' </summary>
        Private Sub moOrderbook_OrderRemoved(ByVal poPosition As Position,
                                              ByVal poOrders As OrderList.UpdateList) Handles moOrderbook.OrderRemoved
            ' Removed orders go to OrderRemoved, which deletes rows by their rebuilt keys.
            OrderRemoved(poPosition, poOrders)
        End Sub

        ''' <summary>
        ''' This will process the Updated event from the Orderbook.  This will 
        ''' receive a list of updates.  These may be records that have been
        ''' modfied.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub moOrderbook_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moOrderbook.OrderUpdate
            ' Position views need the event's Position, so they use the two-argument overload. All
            ' other views use only the update list.
            If meFillViewType = FillViewType.FillsByPriceGrpByPosition OrElse
               meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition Then
                OrderUpdate(e.Position, e.UpdateList)
            Else
                OrderUpdate(e.UpdateList)
            End If
        End Sub

        Private Sub moOrderbook_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As DALLEDEX.APIPlus.Trade) Handles moOrderbook.OrderFill
            ' The single trade passed in is ignored; the grid is refreshed from the order's
            ' current aggregates.
            OrderFill(poPosition, poOrder)
        End Sub

        ''' <summary>
        ''' This will process the Updated to update any strategy leg updates.
        ''' </summary>
        Private Sub moOrderbook_OrderFillLeg(ByVal poPosition As Position,
                                             ByVal poOrder As Order,
                                             ByVal poTradeLeg As TradeLeg) Handles moOrderbook.OrderFillLeg
            ' Leg fills use the same path as direct fills. Leg rows appear only in the
            ' FillsAndLegFills views because only those pass True for legs.
            OrderFill(poPosition, poOrder)
        End Sub

        Private Sub moOrderbook_OrderPerformance(ByVal poOrders As APIPlus.OrderList.UpdateList, ByVal penResponse As ResponsePending) Handles moOrderbook.OrderPerformance
            ' Only the end-of-batch response leads to a refresh; every other ResponsePending value
            ' is ignored.
            If penResponse = ResponsePending.EndBatchReponse Then
                ' Position views are left out here, since their rows are refreshed through the
                ' position events instead.
                If meFillViewType <> FillViewType.FillsByPriceGrpByPosition AndAlso
                   meFillViewType <> FillViewType.FillsAndLegFillsByPriceGrpByPosition Then
                    OrderUpdate(poOrders)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The PnL flag is not read. Any position update rebuilds that position's rows when a
        ''' position view is shown.
        ''' </summary>
        Private Sub moOrderbook_PositionUpdate(ByVal poPosition As Position, ByVal pblnPNLUpdate As Boolean) Handles moOrderbook.PositionUpdate
            Select Case meFillViewType
                Case FillViewType.FillsByPriceGrpByPosition,
                     FillViewType.FillsAndLegFillsByPriceGrpByPosition
                    pgFills.BeginBatchUpdate()
                    ' Rows for the position are rebuilt and passed to AddRow in one batch.
                    For Each oData In GetArraysByPriceFromPosition(poPosition, meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition)
                        pgFills.AddRow(oData)
                    Next
                    pgFills.EndBatchUpdate()
                Case Else
                    ' do nothing
            End Select

        End Sub
#End Region

#Region "Filters"

        ''' <summary>
        ''' Filters orders based on the firm they belong to.
        ''' </summary>
        ''' <param name="poDropDownItem">The firm to filter.</param>
        Private Sub ddcbFirms_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbFirms.CheckedChanged
            If Not poDropDownItem Is Nothing Then
                ' The firm filter is on only while the dropdown is checked. A null item clears
                ' both the flag and the firm name.
                mblnFilterFirm = ddcbFirms.Checked
                mstrFirm = poDropDownItem.Name
            Else
                mblnFilterFirm = False
                mstrFirm = ""
            End If
            ' Firm and exchange changes re-run the grid's row filter without rebuilding rows.
            ' Day-filter changes call RefreshGrid instead.
            pgFills.SetRowFilter(Nothing)
            pgFills.Focus()
        End Sub

        ''' <summary>
        ''' Filters fills based on last update (dated based) and generic status (open/filled).
        ''' </summary>
        ''' <param name="poDropDownItem">The selected status to filter.</param>
        Private Sub ddcbDay_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbDay.CheckedChanged
            If Not poDropDownItem Is Nothing Then
                If Me.ddcbDay.Checked Then
                    ' The item's Tag holds the DayFilterType to apply. Unchecking the dropdown or
                    ' getting a null item resets the filter to Undefined.
                    meGeneralFilter = CType(poDropDownItem.Tag, DayFilterType)
                Else
                    meGeneralFilter = DayFilterType.Undefined
                End If
            Else
                meGeneralFilter = DayFilterType.Undefined
            End If
            ' A day-filter change rebuilds the whole grid, then gives focus back to it.
            RefreshGrid()
            pgFills.Focus()
        End Sub

        ''' <summary>
        ''' Filters orders based on the exchange prop of the order.
        ''' </summary>
        ''' <param name="poDropDownItem">The exchange to filter.</param>
        Private Sub ddcbExchanges_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbExchanges.CheckedChanged
            If Not poDropDownItem Is Nothing Then
                ' Exchange filtering follows the same pattern as the firm filter, keyed by
                ' exchange ID.
                mblnFilterExchange = ddcbExchanges.Checked
                mstrExchangeID = poDropDownItem.Name
            Else
                mblnFilterExchange = False
                mstrExchangeID = ""
            End If
            pgFills.SetRowFilter(Nothing)
            pgFills.Focus()
        End Sub


#End Region

#Region "Settings"

        Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings

            ' Layout is suspended for the whole restore and resumed at the end without forcing an
            ' immediate layout.
            SuspendLayout()

            ' The display configuration is restored and handed to the grid's font helper before
            ' the grid loads its own settings from the same node.
            ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)
            pgFills.SetLocalFontCompatabilityHelper(moDisplayConfig)

            pgFills.LoadSettings(poNode)
            ' A missing attribute falls back to the string "False", so CBool always has something
            ' it can parse.
            chkSelectedAccount.Checked = CBool(GetAttribute(poNode, "MyAct", CStr(False)))
            tscbLock.Checked = CBool(GetAttribute(poNode, "ScrLk", CStr(False)))

            Dim strFirm As String = GetAttribute(poNode, "Firm", "")
            If ddcbFirms.Count > 0 AndAlso Not strFirm = "" Then
                ' The Firm attribute has the form "name,checked". For "X,True", mstrFirm becomes
                ' "X" and the item is selected as checked. With only "X", or with three or more
                ' parts, Checked stays False.
                Dim oParam() As String = Split(strFirm, ",")
                mstrFirm = oParam(0)
                Dim Checked As Boolean
                If oParam.Length = 2 Then Checked = CBool(oParam(1))
                ' The name is stored even when no matching dropdown item exists; in that case the
                ' selection is simply skipped.
                Dim ddi As DropDownItem = Me.ddcbFirms(mstrFirm)
                If Not (ddi Is Nothing) Then ddi.SelectItem(Checked)
            End If

            Dim strExch As String = GetAttribute(poNode, "Exchange", "")
            If ddcbExchanges.Count > 0 AndAlso Not strExch = "" Then
                Dim oParam() As String = Split(strExch, ",")
                mstrExchangeID = oParam(0)
                Dim Checked As Boolean
                If oParam.Length = 2 Then Checked = CBool(oParam(1))
                Dim ddi As DropDownItem = ddcbExchanges(mstrExchangeID)
                ' If no item is found by key, the loop falls back to matching the item's
                ' TextUnChecked against the stored ID.
                If ddi Is Nothing Then
                    For Each expddi As DropDownItem In ddcbExchanges
                        If expddi.TextUnChecked = mstrExchangeID Then
                            ddi = expddi
                            Exit For
                        End If
                    Next
                End If
                If Not (ddi Is Nothing) Then ddi.SelectItem(Checked)
            End If

            ' The tool button shows the saved tool. If that name is missing or is not a
            ' ToolStripBetterMenuItem, the Print tool with the printer image is used instead.
            Dim strToolName As String = GetAttribute(poNode, "Tool", "Print")
            Dim oItem As ToolStripBetterMenuItem = TryCast(tssbTools.DropDownItems(strToolName), ToolStripBetterMenuItem)
            If Not oItem Is Nothing Then
                tssbTools.ImageResource = oItem.ImageResource
                tssbTools.Tag = oItem.Name
                tssbTools.ToolTipText = oItem.ToolTipText
                tssbTools.AutoToolTip = True
            Else
                tssbTools.ImageResource = PngResource.Printer
                tssbTools.Tag = "Print"
                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                tssbTools.AutoToolTip = True
            End If

            ' The order-check filter uses the same "name,checked" format as the firm and exchange
            ' attributes.
            Dim strChk As String = GetAttribute(poNode, "Chk", "")
            If ddcbChk.Count > 0 AndAlso Not strChk = "" Then
                Dim oParam() As String = Split(strChk, ",")
                mstrOrderChecked = oParam(0)
                Dim Checked As Boolean
                If oParam.Length = 2 Then Checked = CBool(oParam(1))
                Dim ddi As DropDownItem = ddcbChk(mstrOrderChecked)
                If Not (ddi Is Nothing) Then ddi.SelectItem(Checked)
            End If

            ' The trade-check filter is restored the same way into mstrTradeChecked.
            Dim strTradeChk As String = GetAttribute(poNode, "TradeChk", "")
            If ddcbTradeChk.Count > 0 AndAlso Not strTradeChk = "" Then
                Dim oParam() As String = Split(strTradeChk, ",")
                mstrTradeChecked = oParam(0)
                Dim Checked As Boolean
                If oParam.Length = 2 Then Checked = CBool(oParam(1))
                Dim ddi As DropDownItem = ddcbTradeChk(mstrTradeChecked)
                If Not (ddi Is Nothing) Then ddi.SelectItem(Checked)
            End If

            ' The current average-price calculation setting is remembered here, before all core
            ' settings are applied.
            meLastAvgPriceCalculation = GlobalCore.Host.Settings.AvgPriceCalculation

            ' All core settings are applied at once so the restored control matches the host's
            ' current configuration.
            OnCoreSettingsChanged(DefaultSettings.SettingType.All)

            Dim eViewType As FillViewType = FillViewType.FillsByPriceGrpByOrder

            ' The view type comes from the selected grid layout name, which must parse as a
            ' FillViewType. Any other name falls back to FillsByPriceGrpByOrder, while
            ' Enum.TryParse also accepts numeric strings.
            Dim nodeValue As String = pgFills.SelectedGridLayoutName
            If Not [Enum].TryParse(nodeValue, eViewType) Then
                eViewType = FillViewType.FillsByPriceGrpByOrder
            End If

            meFillViewType = eViewType

            If Not ddTabs Is Nothing Then
                If ddTabs.Count <> 0 Then
                    ' The tab dropdown is selected to match the restored view, if the dropdown
                    ' exists and has items.
                    ddTabs.SelectItem(meFillViewType.ToString, True)
                End If
            End If

            ' SetView and then UpdateFillBook run only after meFillViewType is set, so the grid is
            ' built for the restored view.
            SetView()

            ' Force update
            UpdateFillBook()

            ResumeLayout(False)

        End Sub

#End Region

    End Class

End Namespace
