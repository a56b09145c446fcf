' Sets which columns of the option sheet grid are shown, and writes the current on-screen order
' back into the shared sheet view settings. ColumnHideUnHide pushes visibility onto the grid: in
' horizontal layout one description column follows a shared header setting, and in vertical layout
' each tagged column follows a flag of the selected view. SetViewOrder goes the other way, reading
' visible columns or rows into the view's SortOrder and then raising a shared settings change for
' that view. Both pick the view the same way, the sheet's own ViewID when PinView is set and
' otherwise the shared current ViewID.
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.OptionSheet.Config

Namespace OptionSheet
    Partial Friend Class OptionSheetGridController
        Implements IDisposable


        ''' <summary>
        ''' Layouts other than Horizontal and Vertical fall through both branches and leave the grid
        ''' untouched.
        ''' </summary>
        Public Sub ColumnHideUnHide()
            ' The count is read once, before any branch; changing column visibility does not add
            ' or remove columns, so the vertical loop's bound stays valid.
            Dim vColumnCount As Integer = moGrid.Columns.Count

            '
            '* Horizontal Layout 
            '*    The Descriptions setting of the sheet header format
            '*    hides/unhides all the options descriptions in one swipe.
            '*
            If moConfig.Layout = modOptions.OptionSheetLayoutType.Horizontal Then

                ' Starts False, so the column is shown only when the shared header Descriptions
                ' setting is on.
                Dim sShowColumnPanel As Boolean = False
                If Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.Descriptions Then
                    sShowColumnPanel = True
                End If

                ' A grid with fewer than three columns has no index 2, so nothing is changed;
                ' otherwise index 2 is the column that this setting toggles.
                If moGrid.Columns.Count >= 3 Then
                    ' Visible is assigned only when it differs from the wanted value, so a column
                    ' that already matches is not touched.
                    If moGrid.Columns(2).Visible <> sShowColumnPanel Then
                        moGrid.Columns(2).Visible = sShowColumnPanel
                    End If
                End If

            ElseIf moConfig.Layout = modOptions.OptionSheetLayoutType.Vertical Then
                '
                '* Vertical Layout 
                '*    The column choices of the current sheet view
                '*    hide/unhide all the customized columns in one swipe.
                '*

                moGrid.BeginUpdate()
                ' BeginUpdate sits before the Try and EndUpdate in the Finally, so the grid's
                ' update is always closed. An exception is traced and swallowed, and the columns
                ' handled before it keep their new visibility.
                Try
                    Dim sViewID As String
                    ' A pinned sheet keeps its own view even when the shared current view changes.
                    If Config.PinView Then
                        sViewID = Config.ViewID
                    Else
                        sViewID = SharedSettingsHost.Instance.SheetViews.ViewID
                    End If
                    Dim sViewConfig1 As Config.ViewConfig = SharedSettingsHost.Instance.SheetViews.GetView(sViewID)


                    For i As Integer = 0 To vColumnCount - 1
                        Dim sColumn = moGrid.Columns.Item(i)
                        ' Columns with no tag, or a blank one, keep whatever visibility they
                        ' already have, so untagged columns are never driven by the view.
                        If sColumn.Tag Is Nothing OrElse String.IsNullOrWhiteSpace(sColumn.Tag.ToString()) Then
                            'column Tag was not set. Ignoring.
                            Continue For
                        End If

                        Dim vTagName As String = sColumn.Tag.ToString()
                        With sViewConfig1
                            ' Tags that match no Case keep their current visibility. The call and
                            ' put columns of a pair, tagged with _c and _p, share one view flag
                            ' and always switch together; for example, ShowCPDelta True shows both
                            ' delta_c and delta_p.
                            Select Case vTagName
                                Case "tags"
                                    ' The "tags" column is always hidden in vertical layout,
                                    ' whatever the view says.
                                    sColumn.Visible = False
                                Case "inv_c", "inv_p"
                                    sColumn.Visible = .ShowInventoryCP
                                Case "invnet"
                                    sColumn.Visible = .ShowInventoryNet
                                Case "theo_c", "theo_p"
                                    ' Some flags are ANDed with
                                    ' GlobalCore.Host.UserData.InRoleANTS1. When that is False,
                                    ' theo_c and theo_p stay hidden even if ShowCPTheo is True.
                                    sColumn.Visible = .ShowCPTheo AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "delta_c", "delta_p"
                                    sColumn.Visible = .ShowCPDelta
                                Case "straddle"
                                    sColumn.Visible = .ShowStraddle AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                ' One flag drives all four edge columns, bid and offer on both the
                                ' call and the put side.
                                Case "bidedge_c", "offeredge_c", "bidedge_p", "offeredge_p"
                                    sColumn.Visible = .ShowEdge AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "bidsize_c", "offersize_c", "bidsize_p", "offersize_p"
                                    sColumn.Visible = .ShowBidAskVolume
                                Case "bidprice_c", "offerprice_c", "bidprice_p", "offerprice_p"
                                    sColumn.Visible = .ShowBidOfferPrice
                                Case "bidvol_c", "offervol_c", "bidvol_p", "offervol_p"
                                    sColumn.Visible = .ShowBidOfferVolatility AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "vol"
                                    sColumn.Visible = .ShowVolatility
                                Case "vega"
                                    sColumn.Visible = .ShowVega
                                Case "vegacash"
                                    sColumn.Visible = .ShowVegaCash
                                Case "oev"
                                    sColumn.Visible = .ShowOEV
                                Case "gamma"
                                    sColumn.Visible = .ShowGamma
                                Case "oeg"
                                    sColumn.Visible = .ShowOEG
                                Case "theta"
                                    sColumn.Visible = .ShowTheta
                                Case "thetacash"
                                    sColumn.Visible = .ShowThetaCash
                                Case "oet"
                                    sColumn.Visible = .ShowOET
                                Case "SlopePremium"
                                    sColumn.Visible = .ShowSlopePremium
                                Case "StrikeDistancePercentage"
                                    sColumn.Visible = .ShowStrikeDistancePercentage
                                Case "StrikeStDevDTE"
                                    sColumn.Visible = .ShowStrikeStDevDTE
                                Case "StrikeStDev"
                                    sColumn.Visible = .ShowStrikeStDev
                                Case "StrikeRent"
                                    sColumn.Visible = .ShowStrikeRent
                                Case "ttv_c", "ttv_p"
                                    sColumn.Visible = .ShowTTV
                                Case "LastTradeVolume_c", "LastTradeVolume_p"
                                    sColumn.Visible = .ShowLastTradeVolume
                                Case "openinterest_c", "openinterest_p"
                                    sColumn.Visible = .ShowOI
                                Case "netchange_c", "netchange_p"
                                    sColumn.Visible = .ShowNetChange
                                Case "LastTradePrice_c", "LastTradePrice_p"
                                    sColumn.Visible = .ShowLastTrade
                                Case "settlement_c", "settlement_p"
                                    sColumn.Visible = .ShowSettles
                                Case "separatorone"
                                    sColumn.Visible = .ShowSeparator1
                                ' strike and striketwo have separate flags, so each strike column
                                ' can be shown or hidden on its own.
                                Case "strike"
                                    sColumn.Visible = .ShowStrike
                                Case "striketwo"
                                    sColumn.Visible = .ShowStrikeTwo
                                Case "WorkingOrders_c", "WorkingOrders_p"
                                    sColumn.Visible = .ShowWorkingOrders
                                ' Four columns share one flag here, the over and under variants
                                ' for calls and puts, and they also need the InRoleANTS1 check.
                                Case "SettleLessTheoOver_c", "SettleLessTheoUnder_c", "SettleLessTheoOver_p", "SettleLessTheoUnder_p"
                                    sColumn.Visible = .ShowSettlesLessTheo AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "LastPriceOverTheo_c", "LastPriceUnderTheo_c", "LastPriceOverTheo_p", "LastPriceUnderTheo_p"
                                    sColumn.Visible = .ShowLastTradePriceOverUnderTheoPrice AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "LastDiffOverTheo_c", "LastDiffUnderTheo_c", "LastDiffOverTheo_p", "LastDiffUnderTheo_p"
                                    sColumn.Visible = .ShowLastTradeDiffOverUnderTheoPrice AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "OpenInterestNetChange_c", "OpenInterestNetChange_p"
                                    sColumn.Visible = .ShowOINetChg
                                Case "SettleLessTheoAtFutSettleUnder_c", "SettleLessTheoAtFutSettleOver_c", "SettleLessTheoAtFutSettleUnder_p", "SettleLessTheoAtFutSettleOver_p"
                                    sColumn.Visible = .ShowSettlesLessTheoPriceAtFutSettleOverUnder AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "TheoAtFutSettle_c", "TheoAtFutSettle_p"
                                    sColumn.Visible = .ShowTheoAtFutSettle AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "TheoVolAtFutSettle_c", "TheoVolAtFutSettle_p"
                                    sColumn.Visible = .ShowTheoVolAtFutSettle AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "SettlementVol_c", "SettlementVol_p"
                                    sColumn.Visible = .ShowSettleVol AndAlso GlobalCore.Host.UserData.InRoleANTS1
                                Case "SettleVolLessTheoVolAtFutSettle_c", "SettleVolLessTheoVolAtFutSettle_p"
                                    sColumn.Visible = .ShowSettleVolLessVolAtSettle AndAlso GlobalCore.Host.UserData.InRoleANTS1
                            End Select
                        End With 'sViewConfig
                    Next i
                Catch exp As Exception
                    ' Only the trace records the failure; callers get no exception.
                    TraceException(TraceLevel.Error, exp, "", "")
                Finally
                    moGrid.EndUpdate()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Records the visible order as the view's SortOrder. It returns early, doing nothing, when
        ''' the grid is not yet built or the resolved view does not exist. Any failure is traced and
        ''' not rethrown.
        ''' </summary>
        Private Sub SetViewOrder()
            Try
                If Not Me.mbIsBuilt Then Return
                Dim sViewId = If(Me.Config.PinView, Me.Config.ViewID, SharedSettingsHost.Instance.SheetViews.ViewID)

                Dim sView = SharedSettingsHost.Instance.SheetViews.GetView(sViewId)
                If sView Is Nothing Then Return

                ' Collects, in display order, column tags in vertical layout or row keys in
                ' horizontal layout.
                Dim sRes As New List(Of String)
                Select Case Me.meLayout
                    Case modOptions.OptionSheetLayoutType.Vertical
                        ' Vertical: the Tag of each visible column, in Columns collection order.
                        ' Hidden columns are left out of the stored order.
                        For Each c As T4Grid.GridColumn In moGrid.Columns
                            If c.Visible Then
                                sRes.Add(CStr(c.Tag))
                            End If
                        Next

                    ' Horizontal: the order lives in the rows, and item 1 of each row's data holds
                    ' its display index.
                    Case modOptions.OptionSheetLayoutType.Horizontal
                        moGrid.BeginUpdate()
                        Try
                            Try
                                ' The first pass sets item 1 to -1 on every row, hidden ones
                                ' included, so rows not shown end up marked -1.
                                For Each r As T4Grid.GridRow In moGrid.Rows
                                    Dim sData As T4Grid.IGridDataObject = r.RowData
                                    sData.Item(1) = -1
                                    ' The changed data object is passed back through UpdateData so
                                    ' the row receives the new index.
                                    r.RowData.UpdateData(sData)
                                Next
                                Dim sIndex As Integer = 0
                                ' The second pass numbers only the visible rows 0, 1, 2… and
                                ' records each row's cell 0. With three rows and the middle one
                                ' hidden, the indexes become 0, -1, 1, and sRes holds the keys of
                                ' the first and third rows.
                                For Each r As T4Grid.GridRow In moGrid.Rows.VisibleRows
                                    Dim sData As T4Grid.IGridDataObject = r.RowData
                                    sData.Item(1) = sIndex
                                    sIndex += 1
                                    r.RowData.UpdateData(sData)
                                    sRes.Add(CStr(r(0)))
                                Next


                            Catch ex As Exception
                                ' This inner catch swallows the error, so EndUpdate still runs and
                                ' SortOrder below is still assigned from whatever was collected
                                ' before the failure.
                                TraceException(TraceLevel.Error, ex, "", "")
                            End Try
                        Finally
                            moGrid.EndUpdate()
                        End Try


                End Select


                'HACK - trigger raise settings change
                sView.SortOrder = sRes.ToArray()
                ' SortOrder is assigned before the event is raised, so handlers read the new
                ' order. The SheetViews category and the view's ObjectId tell listeners which view
                ' changed.
                Settings.SharedSettingsHost.Instance.RaiseSharedSettingsChanged(New OptionSheet.EventArgs.SharedSettingsChangedEventArgs(
                SharedSettingsChangedCategory.SheetViews, sView.ObjectId))
            Catch ex As Exception
                ' This covers view lookup, the vertical pass, the assignment and raising the
                ' event; errors are traced only.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


    End Class
End Namespace
