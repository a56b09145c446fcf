' Declares the enums and delegate that the fill book grid uses to choose a day filter, a fill view
' and the slot of each value in a row's data, and handles the menu commands that set trade check
' marks in bulk. Each menu handler walks only the currently visible rows of pgFills and reads the
' TradeAggregate stored in the row's ColDataIndex.TradeAggregate slot. It then sets one check
' state on every trade and trade leg of every order in that aggregate. Rows without an aggregate
' are skipped. Any exception is traced, not rethrown, so rows handled before the failure keep
' their new state.
Imports T4.Grid
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings
Imports T4.Settings
Imports DALLEDEX.T4Screen2.AutomationClient

Namespace FillBook

    Partial Public Class FillBookGrid
        Inherits ctlCoreBase

        ''' <summary>
        ''' Undefined takes 0, which is the default value of an unset variable of this enum type.
        ''' </summary>
        Public Enum DayFilterType
            Undefined = 0
            CurrentDay = 1
            CurrentDayNoPit = 2
            PreviousDay = 3
        End Enum

        ''' <summary>
        ''' Numbering starts at 1, so a variable of this type that was never assigned reads as
        ''' Undefined.
        ''' </summary>
        Public Enum FillViewType
            Undefined = 0
            FillsByPriceGrpByPosition = 1
            FillsAndLegFillsByPriceGrpByPosition = 2
            FillsByPriceGrpByOrder = 3
            FillsAndLegFillsByPriceGrpByOrder = 4
            Totals = 5
            Detail = 6
            Timesale = 7
            TimesaleDetail = 8
        End Enum

        ''' <summary>
        ''' Members have implicit values 0, 1, 2 and so on in declaration order, for example
        ''' TradeAggregate is 20, so inserting a member shifts the RowData slot of every member
        ''' after it.
        ''' </summary>
        Public Enum ColDataIndex
            FindID
            Account
            AccountID
            AccountNumber
            BuySell
            ContractID
            ExchangeID
            Firm
            Market
            HighlightTime
            TotalFillVolume
            GroupObject
            FirstFill
            LastFill
            TradeDate
            OrderUniqueID
            Chk1
            Chk2
            TradeChk1
            TradeChk2
            TradeAggregate
            Fills
            SubmitTime
            PriceType
            TagRelationID
            OrderTag
            Price
            AverageNet
            AveragePriceDisplay
            AverageLongPriceDisplay
            AverageShortPriceDisplay
        End Enum

        ''' <summary>
        ''' The signature matches the handler frmFillBook attaches to the grid's ViewDescription
        ''' event, which copies the text into the window caption.
        ''' </summary>
        Public Delegate Sub ViewDescriptionEventHandler(pstrDescription As String)

        ''' <summary>
        ''' Sets the second check mark on all trades and legs of the visible rows only, so rows
        ''' hidden by the current filter keep their state.
        ''' </summary>
        Private Sub mnuTradesCheck2All_Click(sender As Object, e As EventArgs) Handles mnuTradesCheck2All.Click
            Try
                For Each oGridRow As GridRow In Me.pgFills.Rows.VisibleRows

                    ' If the stored value in this slot is not a TradeAggregate, the conversion
                    ' raises an exception, and the Catch then ends the walk over all remaining
                    ' rows.
                    Dim oListAggregate As TradeAggregate = oGridRow.RowData(ColDataIndex.TradeAggregate)
                    If oListAggregate IsNot Nothing Then
                        For Each oOrder As Order In oListAggregate.OrderList.Values
                            For Each oTrade As Trade In oOrder.Trades.Trades
                                oTrade.Checked2 = CheckState.Checked
                            Next
                            For Each oTradeLeg As TradeLeg In oOrder.Trades.TradeLegs
                                oTradeLeg.Checked2 = CheckState.Checked
                            Next
                        Next
                    End If

                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Clears the first check mark, using the same walk over visible rows, orders, trades and
        ''' legs as the handler above.
        ''' </summary>
        Private Sub mnuTradesfUncheck1All_Click(sender As Object, e As EventArgs) Handles mnuTradesUncheck1All.Click
            Try
                For Each oGridRow As GridRow In Me.pgFills.Rows.VisibleRows

                    Dim oListAggregate As TradeAggregate = oGridRow.RowData(ColDataIndex.TradeAggregate)
                    If oListAggregate IsNot Nothing Then
                        For Each oOrder As Order In oListAggregate.OrderList.Values
                            For Each oTrade As Trade In oOrder.Trades.Trades
                                oTrade.Checked1 = CheckState.Unchecked
                            Next
                            For Each oTradeLeg As TradeLeg In oOrder.Trades.TradeLegs
                                oTradeLeg.Checked1 = CheckState.Unchecked
                            Next
                        Next
                    End If

                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Clears the second check mark, and unlike the two handlers above it skips Nothing entries
        ''' in OrderList.
        ''' </summary>
        Private Sub mnuTradesUncheck2All_Click(sender As Object, e As EventArgs) Handles mnuTradesUncheck2All.Click
            Try
                For Each oGridRow As GridRow In Me.pgFills.Rows.VisibleRows

                    Dim oListAggregate As TradeAggregate = oGridRow.RowData(ColDataIndex.TradeAggregate)
                    If oListAggregate IsNot Nothing Then
                        For Each oOrder As Order In oListAggregate.OrderList.Values
                            If oOrder IsNot Nothing Then
                                For Each oTrade As Trade In oOrder.Trades.Trades
                                    oTrade.Checked2 = CheckState.Unchecked
                                Next
                                For Each oTradeLeg As TradeLeg In oOrder.Trades.TradeLegs
                                    oTradeLeg.Checked2 = CheckState.Unchecked
                                Next
                            End If
                        Next
                    End If

                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Fixes each control's position in its parent's Controls collection, and in
        ''' FlowLayoutPanel1 that position is the flow order: account checkbox first, then the day,
        ''' firm and exchange selectors.
        ''' </summary>
        Private Sub SetChildIndexes()
            Try
                Me.pnlHeader.Controls.SetChildIndex(Me.pnlTabs, 0)
                Me.pnlHeader.Controls.SetChildIndex(Me.tsTools, 1)
                Me.pnlHeader.Controls.SetChildIndex(Me.lblCount, 2)

                Me.FlowLayoutPanel1.Controls.SetChildIndex(Me.chkSelectedAccount, 0)
                Me.FlowLayoutPanel1.Controls.SetChildIndex(Me.ddcbDay, 1)
                Me.FlowLayoutPanel1.Controls.SetChildIndex(Me.ddcbFirms, 2)
                Me.FlowLayoutPanel1.Controls.SetChildIndex(Me.ddcbExchanges, 3)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class

End Namespace
