' Drives per-cell calculation for the option sheet grid and decides what the grid shows and draws.
' A timer tick calls UpdateCellCalculation, gated by the last subscription check time. That method
' starts the on-screen cell items while the dynamic data handler is subscribed and stops every
' cell item otherwise. Grid event handlers filter rows by key using the active view's flags and,
' for some keys, a user role. They also paint vertical-layout column headers from the first row's
' cell items and limit which header can start a drag-sort, calling SetViewOrder once a drag ends.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionSheet.CellItems

Namespace OptionSheet
Partial Friend Class OptionSheetGridController
    Implements IDisposable

#Region " Members "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Does nothing unless a contract exists, its markets are complete and a dynamic data handler
    ''' is present. Any exception from the grid or cell items is traced rather than raised to the
    ''' timer.
    ''' </summary>
    Private Sub UpdateCellCalculation()

        If Not Contract Is Nothing AndAlso Contract.Markets.Complete AndAlso Not moDynamicDataHandler Is Nothing Then
            Try
                ' While subscribed, only cells the user can see are started, so off-screen cells
                ' stay idle. When not subscribed, every row and column is swept so no cell keeps
                ' calculating.
                If moDynamicDataHandler.IsSubscribed() Then
                    Dim loRow As GridRow
                    Dim loCellItem As SheetCellItem
                    ' Displayed rows and DisplayedColumns limit the start pass to the visible part
                    ' of the grid. Cells that scroll into view are picked up on a later call.
                    Dim loRows As GridRow() = Me.moGrid.GetDisplayedRows
                    For lnIndex As Integer = 0 To loRows.Length - 1
                        loRow = loRows(lnIndex)
                        For Each loCol As GridColumn In Me.moGrid.DisplayedColumns
                            ' Cells that hold no SheetCellItem, such as plain values, are skipped
                            ' by the TryCast check.
                            loCellItem = TryCast(loRow(loCol.DataIndex), SheetCellItem)
                            If Not loCellItem Is Nothing Then
                                loCellItem.Start()
                            End If
                        Next
                    Next
                Else
                    Dim loCellItem As SheetCellItem
                    ' Rows and Columns are used here instead of the displayed sets, so cells
                    ' started earlier and since scrolled away are stopped too.
                    For Each loRow As GridRow In Me.moGrid.Rows
                        For Each loCol As GridColumn In Me.moGrid.Columns
                            loCellItem = TryCast(loRow(loCol.DataIndex), SheetCellItem)
                            If Not loCellItem Is Nothing Then
                                loCellItem.Stop()
                            End If
                        Next
                    Next
                End If
            Catch ex As Exception
                Tracing.ErrorTrace("OptionSheetGridController.UpdateCellCalculation(), Error: {0}", ex)
            End Try
        End If
    End Sub

    Private Sub moDragSortGridController_BeginDragSort(ByVal sender As Object, ByVal e As Global.DALLEDEX.T4Grid.Controllers.DragSort.BeginDragSortEventArgs) Handles moDragSortGridController.BeginDragSort
        ' only allow to drag column header
        If meLayout = modOptions.OptionSheetLayoutType.Horizontal Then
            ' In horizontal layout only the column whose Name is "2" may start a drag. Other hits
            ' leave BeginDragging as the grid set it.
            If Not e.HitInfo.Column Is Nothing AndAlso e.HitInfo.Column.Name = "2" Then
                e.BeginDragging = True
            End If
        Else
            ' Vertical layout never allows a drag-sort.
            e.BeginDragging = False
        End If
    End Sub

    Private Sub moDragSortGridController_EndDragSort(ByVal sender As Object, ByVal e As Global.DALLEDEX.T4Grid.Controllers.DragSort.EndDragSortEventArgs) Handles moDragSortGridController.EndDragSort
        ' Runs after every completed drag-sort, so SetViewOrder sees the row order the drag left
        ' behind.
        SetViewOrder()
    End Sub

    Private Sub moGrid_CustomDrawHeaderCell(ByVal sender As Object, ByVal e As Global.DALLEDEX.T4Grid.CustomDrawHeaderCellEventArgs) Handles moGrid.CustomDrawColumnHeaderCell
        Try
            ' Custom header painting applies only to vertical layout and needs at least one row.
            ' The header takes its content from row 0's cell in the same data column.
            If moConfig.Layout = modOptions.OptionSheetLayoutType.Vertical Then
                If e.Grid.Rows.Count > 0 Then
                    Dim oRow As GridRow = e.Grid.Rows(0)
                    Dim loCellItem As CellBSCPTextItem = TryCast(oRow.RowData(e.Column.DataIndex), CellBSCPTextItem)
                    If Not loCellItem Is Nothing Then
                        ' The order matters: background first, then the cell item's own paint over
                        ' it, then the border on top. Setting Handled stops the grid's default
                        ' header drawing from overwriting this.
                        e.DrawCellBackground()
                        loCellItem.PaintCell(e.Graphics, e.BoundingRect, e.Style.BackColor)
                        e.DrawCellBorder()
                        e.Handled = True
                    End If
                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("CellBSCPTextItem.OnCustomPaint(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Filter column out from dragsort list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub moGrid_CustomFilterRow(ByVal sender As Object, ByVal e As Global.DALLEDEX.T4Grid.CustomFilterEventArgs) Handles moGrid.CustomFilterRow

        ' The first cell of each row holds a string key that picks the rule below. If that cell is
        ' not a string, the row is left unfiltered in horizontal layout.
        Dim sColumnName As String = TryCast(e.Row(0), String)
        If moConfig.Layout = modOptions.OptionSheetLayoutType.Horizontal Then
            If Not sColumnName Is Nothing Then
                Dim sViewID As String
                ' A pinned sheet keeps its own ViewID, while an unpinned sheet follows the view
                ' currently selected in the shared settings.
                If Config.PinView Then
                    sViewID = Config.ViewID
                Else
                    sViewID = Settings.SharedSettingsHost.Instance.SheetViews.ViewID
                End If
                ' The With block reads every Show flag from this one view object, so all rules use
                ' the same settings.
                Dim loView As OptionSheet.Config.ViewConfig = Settings.SharedSettingsHost.Instance.SheetViews.GetView(sViewID)
                With loView
                    Select Case sColumnName

                        ' Keys with no matching Case leave Filtered unchanged. Only the keys
                        ' listed here can be hidden by the view.
                        Case "tags"
                            e.Filtered = True

                        Case "inv_c", "inv_p"
                            e.Filtered = Not .ShowInventoryCP

                        Case "invnet"
                            e.Filtered = Not .ShowInventoryNet

                        ' Theo Price Column
                        Case "theo_c", "theo_p"
                            ' Hidden when either the view flag is off or the user lacks
                            ' InRoleANTS1. For example, ShowCPTheo True with InRoleANTS1 False
                            ' still filters the row, because Not False is True. The same two-part
                            ' rule is used for straddle, edge, bid/offer volatility and the
                            ' settle/theo keys.
                            e.Filtered = Not .ShowCPTheo OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "delta_c", "delta_p"
                            e.Filtered = Not .ShowCPDelta

                        Case "straddle"
                            e.Filtered = Not .ShowStraddle OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        ' Call and put variants of a key share one flag, so they are always shown
                        ' or hidden together.
                        Case "bidedge_c", "offeredge_c", "bidedge_p", "offeredge_p"
                            e.Filtered = Not .ShowEdge OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "bidsize_c", "offersize_c", "bidsize_p", "offersize_p"
                            e.Filtered = Not .ShowBidAskVolume

                        Case "bidprice_c", "offerprice_c", "bidprice_p", "offerprice_p"
                            e.Filtered = Not .ShowBidOfferPrice

                        Case "bidvol_c", "offervol_c", "bidvol_p", "offervol_p"
                            e.Filtered = Not .ShowBidOfferVolatility OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "vol"
                            e.Filtered = Not .ShowVolatility

                        Case "vega"
                            e.Filtered = Not .ShowVega

                        Case "vegacash"
                            e.Filtered = Not .ShowVegaCash

                        Case "oev"
                            e.Filtered = Not .ShowOEV

                        Case "gamma"
                            e.Filtered = Not .ShowGamma

                        Case "oeg"
                            e.Filtered = Not .ShowOEG

                        Case "theta"
                            e.Filtered = Not .ShowTheta

                        Case "thetacash"
                            e.Filtered = Not .ShowThetaCash

                        Case "oet"
                            e.Filtered = Not .ShowOET

                        Case "SlopePremium"
                            e.Filtered = Not .ShowSlopePremium

                        Case "StrikeDistancePercentage"
                            e.Filtered = Not .ShowStrikeDistancePercentage

                        ' StrikeStDevDTE and StrikeStDev are separate keys with their own flags.
                        ' Hiding one does not affect the other.
                        Case "StrikeStDevDTE"
                            e.Filtered = Not .ShowStrikeStDevDTE
                        Case "StrikeStDev"
                            e.Filtered = Not .ShowStrikeStDev
                        Case "StrikeRent"
                            e.Filtered = Not .ShowStrikeRent


                            ' Volume & Open Interest Column
                        Case "ttv_c", "ttv_p"
                            e.Filtered = Not .ShowTTV

                        Case "LastTradeVolume_c", "LastTradeVolume_p"
                            e.Filtered = Not .ShowLastTradeVolume

                        Case "openinterest_c", "openinterest_p"
                            e.Filtered = Not .ShowOI

                        Case "netchange_c", "netchange_p"
                            e.Filtered = Not .ShowNetChange

                        Case "LastTradePrice_c", "LastTradePrice_p"
                            e.Filtered = Not .ShowLastTrade


                            ' Theo Analytics Column
                        Case "SettleLessTheoAtFutSettleUnder_c", "SettleLessTheoAtFutSettleOver_c", "SettleLessTheoAtFutSettleUnder_p", "SettleLessTheoAtFutSettleOver_p"
                            ' All four over/under call and put keys depend on the single
                            ' ShowSettlesLessTheoPriceAtFutSettleOverUnder flag plus the role
                            ' check.
                            e.Filtered = Not .ShowSettlesLessTheoPriceAtFutSettleOverUnder OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "TheoAtFutSettle_c", "TheoAtFutSettle_p"
                            e.Filtered = Not .ShowTheoAtFutSettle OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "TheoVolAtFutSettle_c", "TheoVolAtFutSettle_p"
                            e.Filtered = Not .ShowTheoVolAtFutSettle OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "SettlementVol_c", "SettlementVol_p"
                            e.Filtered = Not .ShowSettleVol OrElse Not GlobalCore.Host.UserData.InRoleANTS1

                        Case "SettleVolLessTheoVolAtFutSettle_c", "SettleVolLessTheoVolAtFutSettle_p"
                            e.Filtered = Not .ShowSettleVolLessVolAtSettle OrElse Not GlobalCore.Host.UserData.InRoleANTS1


                            ' strike column, separator 1&2
                        Case "settlement_c", "settlement_p"
                            e.Filtered = Not .ShowSettles

                        Case "strike"
                            e.Filtered = Not .ShowStrike

                        Case "separatorone"
                            e.Filtered = Not .ShowSeparator1

                        Case "striketwo"
                            e.Filtered = Not .ShowStrikeTwo



                            ' Bid Ask Band
                        Case "WorkingOrders_c", "WorkingOrders_p"
                            e.Filtered = Not .ShowWorkingOrders


                            ' Last Trade Trigger Column
                        Case "SettleLessTheoOver_c", "SettleLessTheoUnder_c", "SettleLessTheoOver_p", "SettleLessTheoUnder_p"
                            e.Filtered = Not .ShowSettlesLessTheo OrElse Not GlobalCore.Host.UserData.InRoleANTS1
                        Case "LastPriceOverTheo_c", "LastPriceUnderTheo_c", "LastPriceOverTheo_p", "LastPriceUnderTheo_p"
                            e.Filtered = Not .ShowLastTradePriceOverUnderTheoPrice OrElse Not GlobalCore.Host.UserData.InRoleANTS1
                        Case "LastDiffOverTheo_c", "LastDiffUnderTheo_c", "LastDiffOverTheo_p", "LastDiffUnderTheo_p"
                            e.Filtered = Not .ShowLastTradeDiffOverUnderTheoPrice OrElse Not GlobalCore.Host.UserData.InRoleANTS1
                        Case "OpenInterestNetChange_c", "OpenInterestNetChange_p"
                            e.Filtered = Not .ShowOINetChg

                        ' Like "tags", "head" is always filtered in horizontal layout, whatever
                        ' the view settings say.
                        Case "head"
                            e.Filtered = True
                    End Select
                End With
            End If
        ElseIf moConfig.Layout = modOptions.OptionSheetLayoutType.Vertical Then
            ' In vertical layout no view flags are consulted, and only the "tags" row is hidden.
            If sColumnName = "tags" Then
                e.Filtered = True
            End If
        End If
    End Sub

#End Region

#Region "Timer"

    Private Sub moCheckTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles moCheckTimer.Tick
        ' Skips the work once the controller or grid has been disposed, because ticks can still
        ' arrive during teardown.
        If Not mbIsDisposed AndAlso Not moGrid Is Nothing AndAlso Not moGrid.IsDisposed Then
            'update the subscription status
            If (HighResolutionDateTime.Now.Subtract(mdtLastSubscriptionCheckTime).TotalMilliseconds >= 100) Then
                UpdateCellCalculation()
                ' Setting the check time to Date.MaxValue makes the elapsed time negative. No
                ' later tick repeats the update until the field is given an earlier time.
                mdtLastSubscriptionCheckTime = Date.MaxValue
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
