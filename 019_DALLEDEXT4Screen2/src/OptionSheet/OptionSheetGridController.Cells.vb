Imports DALLEDEX.T4Grid

Namespace OptionSheet
    ''' <summary>
    ''' The sheet's cells are matrix cell items (BuildSheet): the grid asks each for its style, its text and
    ''' its painting.
    ''' </summary>
    Partial Friend Class OptionSheetGridController

        Private Shared Function CellAt(ByVal poRow As GridRow, ByVal poColumn As GridColumn) As Global.DALLEDEX.T4Grid.Matrix.CellItem
            If poRow Is Nothing OrElse poColumn Is Nothing Then Return Nothing
            Return TryCast(poRow(poColumn.DataIndex), Global.DALLEDEX.T4Grid.Matrix.CellItem)
        End Function

        Private Sub moGrid_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs) Handles moGrid.CustomCellStyle
            Dim loItem = CellAt(e.Row, e.Column)
            If loItem IsNot Nothing Then loItem.OnCustomizeDisplayStyle(moGrid, e)
        End Sub

        Private Sub moGrid_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs) Handles moGrid.CustomFormatCellDisplayText
            Dim loItem = CellAt(e.Row, e.Column)
            If loItem IsNot Nothing Then loItem.OnCustomizeDisplayText(moGrid, e)
        End Sub

        Private Sub moGrid_CustomDrawGridCell(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs) Handles moGrid.CustomDrawGridCell
            Dim loItem = CellAt(e.Row, e.Column)
            If loItem IsNot Nothing Then loItem.OnCustomPaint(moGrid, e)
        End Sub

        ''' <summary>
        ''' Rows added, the sheet scrolled or resized: the cells now shown start their live updates
        ''' at the check timer's next tick (only the shown cells are started).
        ''' </summary>
        Private Sub moGrid_ShownCellsChanged() Handles moGrid.EndAddRow, moGrid.ScrollPositionChanged, moGrid.SizeChanged
            UpdateCheckTime()
        End Sub

        Private Sub moGrid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moGrid.MouseDown
            mMouseDownHitInfo = GetHitInfo(e.X, e.Y)
        End Sub

        ''' <summary>
        ''' A click (pressed and released on one cell) on an option's theo or delta adds the option to
        ''' the strategy solver as a leg (bought with the left button, else sold), as the solver's note
        ''' says. On a bid or offer price, size or edge it trades the option as the futures strip's bid
        ''' and offer do: the side from the button and the join setting of the cell's kind, the
        ''' quantity and price levels of the month's click trading settings or the global ones, through
        ''' the price prompt; in a contract window when the sheet enters trades there or the side has
        ''' no price. View-only sheets and months trade nothing.
        ''' </summary>
        Private Sub moGrid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moGrid.MouseUp
            Dim loDown As SheetHitInfo = mMouseDownHitInfo
            mMouseDownHitInfo = Nothing
            Try
                Dim loHit As SheetHitInfo = GetHitInfo(e.X, e.Y)
                If loDown Is Nothing OrElse loHit.StrikeGroup Is Nothing OrElse loHit.Row <> loDown.Row OrElse loHit.Column <> loDown.Column Then Return
                Dim loMarket As Market = loHit.StrikeGroup.GetMarket(loHit.CallPut)
                If loMarket Is Nothing Then Return
                If loHit.Display = OptionSheetCellItemDisplayType.ModelOutput AndAlso (loHit.ModelDisplay = OptionsMath.Util.ModelOutputType.Price OrElse loHit.ModelDisplay = OptionsMath.Util.ModelOutputType.Delta) Then
                    GlobalCore.OptionStrategySolverAddLeg(loMarket, If(e.Button = MouseButtons.Left, BuySell.Buy, BuySell.Sell))
                    Return
                End If
                Dim loGlobal = Settings.SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig
                Dim lbJoin As Boolean
                Select Case loHit.Display
                    Case OptionSheetCellItemDisplayType.BidPrice, OptionSheetCellItemDisplayType.OfferPrice : lbJoin = loGlobal.LeftJoinPrice
                    Case OptionSheetCellItemDisplayType.BidVolume, OptionSheetCellItemDisplayType.OfferVolume : lbJoin = loGlobal.LeftJoinSize
                    Case OptionSheetCellItemDisplayType.BidEdge, OptionSheetCellItemDisplayType.OfferEdge : lbJoin = loGlobal.LeftJoinEdge
                    Case Else : Return
                End Select
                Dim lbOffer As Boolean = loHit.Display = OptionSheetCellItemDisplayType.OfferPrice OrElse loHit.Display = OptionSheetCellItemDisplayType.OfferVolume OrElse loHit.Display = OptionSheetCellItemDisplayType.OfferEdge
                Dim loProfileConfig As Config.ProfileConfig = Nothing
                Dim loMonth As Config.ProfileClickTradingConfig = If(Profile IsNot Nothing AndAlso Profile.Config.TryGetConfigEx(loProfileConfig), loProfileConfig.ClickTradingConfig, Nothing)
                If loGlobal.ViewOnlySheet OrElse (loMonth IsNot Nothing AndAlso loMonth.ViewOnly) Then Return
                Dim liQuantity As Integer = If(loMonth IsNot Nothing AndAlso loMonth.ClickTradingQuantitiesEnabled, loMonth.ProfileOptionQuantity, loGlobal.OptionQuantity)
                Dim liLevels As Integer = If(loMonth IsNot Nothing AndAlso loMonth.UseProfilePricePromptLevels, loMonth.ProfileOptionPricePromptLevels, loGlobal.PricePromptLevelsOptions)
                Dim loDepth As MarketDepth = loMarket.GetDepth()
                Dim loPrice As Price? = If(lbOffer, loDepth.DisplayBestOffer.Price, loDepth.DisplayBestBid.Price)
                If moConfig.UseContractWindowEntry OrElse Not loPrice.HasValue Then
                    GlobalCore.NewContractWindow(Nothing, loMarket.Contract, loMarket.MarketID, "", liQuantity, "")
                    Return
                End If
                Dim leBuySell As BuySell = modOptions.GetBuySell(lbOffer, e.Button <> MouseButtons.Left, lbJoin)
                Dim loSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionSheet, OrderSourceMethod.Unknown)
                loSubmit.Add(GlobalCore.Account, loMarket, leBuySell, PriceType.Limit, TimeType.Normal, liQuantity, loPrice, Nothing, OpenClose.Undefined, "", Nothing, Nothing, GlobalCore.IsPrimaryUser, 0, "", 0)
                Dim loRect As New Rectangle(moGrid.PointToScreen(loHit.GridCellRect.Location), loHit.GridCellRect.Size)
                Dialogs.PriceConfirm(moGrid.FindForm(), loMarket, loPrice, loRect, loSubmit, liLevels, moGrid.Font, leBuySell = BuySell.Sell, GlobalCore.Settings.OrderEntrySettings.TradeConfirmations <> TradeConfirm.None)
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class
End Namespace
