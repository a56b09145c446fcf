Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.T4Grid

Imports DALLEDEX.T4Screen2.Classes
Imports DALLEDEX.T4Screen2.Definitions
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.OptionSheet.CellItems
Imports T4Spreader.T4Spread

Namespace OptionSheet
    Partial Friend Class OptionSheetGridController
        Implements IDisposable


        ''' <summary>
        ''' Построение вертикальной таблицы
        ''' </summary>
        Private Sub BuildVerticalSheet()
            ' Any exception during the build is traced and not rethrown. A failure before
            ' UpdateGrid leaves the grid as it was. A failure after it leaves the cells in place
            ' but the tags or column 0 visibility unset.
            Try
                ' Columns may size individually. The sheet mixes narrow flags and inventory
                ' columns with wide price and volatility columns.
                moGrid.AllColumnsSameWidth = False

                ' The builder accumulates header strings, cell items and borders across all rows.
                ' The grid is written once, at UpdateGrid.
                Dim matrixBuilder As New Matrix.MatrixBuilder
                ' nRowIndex stays 0 for the whole header. Every header key and every
                ' CellBSCPTextItem therefore lands in grid row 0. The strike rows use currentIndex
                ' instead, which starts at 1, so the header and the data never share a row.
                Dim nRowIndex As Integer = 0
                ' nColumnIndex counts header columns from 0 ("tags") upward. After the last header
                ' statement it holds 82, the same as the number of keys in oDisplayedGridColumns.
                ' That equality is what lets the tag loop after UpdateGrid pair keys with columns
                ' by position.
                Dim nColumnIndex As Integer = 0
                ' Column offset added to nColumnIndex when each header item is constructed. The
                ' strike rows never read it. They position cells with nCurrentColumColIndex alone.
                Dim nCurrentColumnIndex As Integer = 0
                ' Row offset added to nRowIndex for each header item. Like the column offset, it
                ' plays no part in placing the strike-row cells.
                Dim nCurrentRowIndex As Integer = 0
                ' Column keys in final left-to-right order: index 0 is "tags", then the call side,
                ' "strike" at index 34, the mirrored put side, and the strike-level analytics.
                ' Each key here must sit at the same position as its header item and its per-row
                ' cell. Adding, removing or moving a column means editing all three places
                ' together.
                Dim oDisplayedGridColumns As New List(Of String)({
                    "tags", "inv_c", "inv_p", "invnet", "LastTradeVolume_c", "LastTradePrice_c", "bidedge_c", "bidsize_c", "bidvol_c", "bidprice_c", "LastPriceUnderTheo_c", "LastDiffUnderTheo_c", "SettleLessTheoUnder_c", "delta_c", "OpenInterestNetChange_c",
                    "openinterest_c", "ttv_c", "netchange_c", "settlement_c", "SettleVolLessTheoVolAtFutSettle_c", "SettlementVol_c", "TheoVolAtFutSettle_c", "SettleLessTheoAtFutSettleUnder_c", "TheoAtFutSettle_c", "SettleLessTheoAtFutSettleOver_c", "theo_c",
                    "SettleLessTheoOver_c", "LastDiffOverTheo_c", "LastPriceOverTheo_c", "offerprice_c", "offervol_c", "offersize_c", "offeredge_c", "WorkingOrders_c", "strike", "WorkingOrders_p", "bidedge_p", "bidsize_p", "bidvol_p", "bidprice_p",
                    "LastPriceUnderTheo_p", "LastDiffUnderTheo_p", "SettleLessTheoUnder_p", "theo_p", "SettleLessTheoAtFutSettleOver_p", "TheoAtFutSettle_p", "SettleLessTheoAtFutSettleUnder_p", "TheoVolAtFutSettle_p", "SettlementVol_p",
                    "SettleVolLessTheoVolAtFutSettle_p", "settlement_p", "netchange_p", "ttv_p", "openinterest_p", "OpenInterestNetChange_p", "delta_p", "SettleLessTheoOver_p", "LastDiffOverTheo_p", "LastPriceOverTheo_p", "offerprice_p", "offervol_p", "offersize_p",
                    "offeredge_p", "LastTradePrice_p", "LastTradeVolume_p", "straddle", "striketwo", "separatorone", "vol", "vega", "vegacash", "oev", "gamma", "oeg", "theta", "thetacash", "oet", "SlopePremium", "StrikeDistancePercentage", "StrikeStDevDTE", "StrikeStDev", "StrikeRent"})

                ' Column 0 gets only a plain string value and no header cell item. Unlike every
                ' other column, it has no CellBSCPTextItem.
                matrixBuilder.SetCellValue("tags", nRowIndex, nColumnIndex)
                ' Moving past column 0 here puts inv_c at column 1. That is the same column where
                ' every strike row places its first inventory cell, so header and data stay
                ' aligned from the first visible column.
                nColumnIndex += 1

                ' Header items are built with their own row and column. nCurrentRowIndex and
                ' nCurrentColumnIndex are never changed from 0, so each item lands at (0,
                ' nColumnIndex), the same cell the string key was just written to. The same
                ' statement then advances nColumnIndex, so the key, the item and the increment
                ' must stay on one line or in this order.
                matrixBuilder.SetCellValue("inv_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hInventoryCP, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 2, inv_p. It uses the same hInventoryCP handle as inv_c and differs only
                ' by CallPutType.Put instead of Call.
                matrixBuilder.SetCellValue("inv_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hInventoryCP, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 3, invnet. The net inventory header has no side, so it takes
                ' CallPutType.NA and its own hInventoryNet handle. Its data cell is a
                ' CellAccountNetInventory with no CallPutType argument.
                matrixBuilder.SetCellValue("invnet", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hInventoryNet, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1

                ' Column 4, LastTradeVolume_c, the leftmost call market column. Its data cell uses
                ' the LastTradedTotalVolume display type, so the key and the display type names
                ' differ and are paired only by position.
                matrixBuilder.SetCellValue("LastTradeVolume_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradeVolume, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 5, LastTradePrice_c. The put side repeats this pair at columns 63 and 64
                ' in the opposite order, price before volume.
                matrixBuilder.SetCellValue("LastTradePrice_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradePrice, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Bid columns carry BuySell.Buy and offer columns carry BuySell.Sell.
                ' Informational columns carry BuySell.Undefined.
                matrixBuilder.SetCellValue("bidedge_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidEdge, CallPutType.Call, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 7, bidsize_c. In the strike rows the cell at this position is built with
                ' the BidVolume display type, not one named after size.
                matrixBuilder.SetCellValue("bidsize_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidSize, CallPutType.Call, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 8, bidvol_c. Its data cell uses BidVolatility.
                matrixBuilder.SetCellValue("bidvol_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidVol, CallPutType.Call, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 9, bidprice_c, the last of the four call bid columns (6 to 9). All four
                ' carry BuySell.Buy.
                matrixBuilder.SetCellValue("bidprice_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidPrice, CallPutType.Call, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1

                ' Column 10. This column and the next two (10 to 12) sit between the call bid
                ' block and delta_c. Columns 26 to 28 on the far side of theo_c hold their Over
                ' counterparts in reverse order.
                matrixBuilder.SetCellValue("LastPriceUnderTheo_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceUnderTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 11, LastDiffUnderTheo_c.
                matrixBuilder.SetCellValue("LastDiffUnderTheo_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffUnderTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 12. The key reads SettleLessTheoUnder_c while the handle is
                ' hSettleLessTheoUnderTheo. The column Tag comes only from oDisplayedGridColumns,
                ' so the key string in that list is what other code sees.
                matrixBuilder.SetCellValue("SettleLessTheoUnder_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoUnderTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 13, delta_c. Its data cell is a CellModelOutputItem built with
                ' ModelOutputType.Delta.
                matrixBuilder.SetCellValue("delta_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hDelta, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1

                ' Column 14, the first call column whose strike-row cells get the accent bottom
                ' border on every third row. The group runs to column 24.
                matrixBuilder.SetCellValue("OpenInterestNetChange_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOINC, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 15, openinterest_c, backed by the hOI handle.
                matrixBuilder.SetCellValue("openinterest_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOI, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 16, ttv_c.
                matrixBuilder.SetCellValue("ttv_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTTV, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 17, netchange_c.
                matrixBuilder.SetCellValue("netchange_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hNetChange, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 18, settlement_c. In the strike rows this position holds the
                ' SettlementPrice display type.
                matrixBuilder.SetCellValue("settlement_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlement, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 19. The header key SettleVolLessTheoVolAtFutSettle_c pairs with the
                ' shorter SettleVolLessVolAtSettle display type in the data row.
                matrixBuilder.SetCellValue("SettleVolLessTheoVolAtFutSettle_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleVolLessTheoVolAtFutSettle, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 20, SettlementVol_c. The data cell uses the SettleVol display type.
                matrixBuilder.SetCellValue("SettlementVol_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlementVolatility, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 21, TheoVolAtFutSettle_c. In the strike rows this is a
                ' CellModelOutputItem with the VolAtSettle display type, not a
                ' CellAtTheMoneyStrikeItem.
                matrixBuilder.SetCellValue("TheoVolAtFutSettle_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoVolAtFutSettle, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 22. Its data cell uses SettleLessTheoAtSettleUnderTheoAtSettle.
                matrixBuilder.SetCellValue("SettleLessTheoAtFutSettleUnder_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleUnderTheoAtFutSettle, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 23, TheoAtFutSettle_c. Like column 21, the strike-row cell here is a
                ' model-output item (TheoAtSettle).
                matrixBuilder.SetCellValue("TheoAtFutSettle_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoAtFutSettle, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 24, the last column of the call-side accent border group.
                matrixBuilder.SetCellValue("SettleLessTheoAtFutSettleOver_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleOverTheoAtFutSettle, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 25, theo_c. Its data cell is a CellModelOutputItem with
                ' ModelOutputType.Theo.
                matrixBuilder.SetCellValue("theo_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 26, SettleLessTheoOver_c, the first of columns 26 to 28. Read outward
                ' from theo_c, they mirror columns 12 back to 10.
                matrixBuilder.SetCellValue("SettleLessTheoOver_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoOverTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 27, LastDiffOverTheo_c.
                matrixBuilder.SetCellValue("LastDiffOverTheo_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffOverTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 28, LastPriceOverTheo_c.
                matrixBuilder.SetCellValue("LastPriceOverTheo_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceOverTheo, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 29, offerprice_c. The call offer block (29 to 32) runs price, vol, size,
                ' edge. That is the reverse of the call bid block's edge, size, vol, price.
                matrixBuilder.SetCellValue("offerprice_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferPrice, CallPutType.Call, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 30, offervol_c. The data cell uses OfferVolatility.
                matrixBuilder.SetCellValue("offervol_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferVol, CallPutType.Call, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 31, offersize_c. The data cell uses OfferVolume, the same name split as
                ' bidsize_c and BidVolume.
                matrixBuilder.SetCellValue("offersize_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferSize, CallPutType.Call, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 32, offeredge_c, the last call column that carries BuySell.Sell.
                matrixBuilder.SetCellValue("offeredge_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferEdge, CallPutType.Call, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Both working-order columns share hWorkingOrders and differ only by CallPutType.
                ' They flank the strike column on each side.
                matrixBuilder.SetCellValue("WorkingOrders_c", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hWorkingOrders, CallPutType.Call, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' The strike header has no call or put side (CallPutType.NA) and marks the centre
                ' between the call block on the left and the put block on the right.
                matrixBuilder.SetCellValue("strike", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrike, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 35, WorkingOrders_p, the first put column. After this statement
                ' nColumnIndex is 36.
                matrixBuilder.SetCellValue("WorkingOrders_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hWorkingOrders, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 36. The put bid block (36 to 39) keeps the call bid order, edge, size,
                ' vol, price, rather than mirroring it around the strike.
                matrixBuilder.SetCellValue("bidedge_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidEdge, CallPutType.Put, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 37, bidsize_p. It pairs with the BidVolume display type in the data row.
                matrixBuilder.SetCellValue("bidsize_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidSize, CallPutType.Put, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 38, bidvol_p.
                matrixBuilder.SetCellValue("bidvol_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidVol, CallPutType.Put, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 39, bidprice_p, the last put column carrying BuySell.Buy.
                matrixBuilder.SetCellValue("bidprice_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidPrice, CallPutType.Put, BuySell.Buy, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 40. Columns 40 to 42 repeat the call columns 10 to 12 in the same order,
                ' not mirrored.
                matrixBuilder.SetCellValue("LastPriceUnderTheo_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceUnderTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 41, LastDiffUnderTheo_p.
                matrixBuilder.SetCellValue("LastDiffUnderTheo_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffUnderTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 42, SettleLessTheoUnder_p.
                matrixBuilder.SetCellValue("SettleLessTheoUnder_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoUnderTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 43, theo_p. On the put side theo comes before the settlement group, while
                ' theo_c at column 25 comes after it.
                matrixBuilder.SetCellValue("theo_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 44, the first put column whose strike-row cells use the accent border.
                ' The group runs through column 54.
                matrixBuilder.SetCellValue("SettleLessTheoAtFutSettleOver_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleOverTheoAtFutSettle, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 45, TheoAtFutSettle_p. Its data cell is a model-output item, as on the
                ' call side.
                matrixBuilder.SetCellValue("TheoAtFutSettle_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoAtFutSettle, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 46.
                matrixBuilder.SetCellValue("SettleLessTheoAtFutSettleUnder_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleUnderTheoAtFutSettle, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 47, TheoVolAtFutSettle_p. Its data cell is the VolAtSettle model-output
                ' item.
                matrixBuilder.SetCellValue("TheoVolAtFutSettle_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoVolAtFutSettle, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 48, SettlementVol_p.
                matrixBuilder.SetCellValue("SettlementVol_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlementVolatility, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 49.
                matrixBuilder.SetCellValue("SettleVolLessTheoVolAtFutSettle_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleVolLessTheoVolAtFutSettle, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 50, settlement_p.
                matrixBuilder.SetCellValue("settlement_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlement, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 51, netchange_p.
                matrixBuilder.SetCellValue("netchange_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hNetChange, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 52, ttv_p.
                matrixBuilder.SetCellValue("ttv_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTTV, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 53, openinterest_p.
                matrixBuilder.SetCellValue("openinterest_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOI, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 54, OpenInterestNetChange_p, the last put column in the accent border
                ' group.
                matrixBuilder.SetCellValue("OpenInterestNetChange_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOINC, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 55, delta_p. It sits just outside the accent group, as delta_c does at
                ' column 13.
                matrixBuilder.SetCellValue("delta_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hDelta, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 56. Columns 56 to 58 repeat the call columns 26 to 28 in the same order.
                matrixBuilder.SetCellValue("SettleLessTheoOver_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoOverTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 57, LastDiffOverTheo_p.
                matrixBuilder.SetCellValue("LastDiffOverTheo_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffOverTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 58, LastPriceOverTheo_p.
                matrixBuilder.SetCellValue("LastPriceOverTheo_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceOverTheo, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 59. The put offer block (59 to 62) keeps the call offer order: price,
                ' vol, size, edge.
                matrixBuilder.SetCellValue("offerprice_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferPrice, CallPutType.Put, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 60, offervol_p.
                matrixBuilder.SetCellValue("offervol_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferVol, CallPutType.Put, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 61, offersize_p.
                matrixBuilder.SetCellValue("offersize_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferSize, CallPutType.Put, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 62, offeredge_p, the last put column carrying BuySell.Sell.
                matrixBuilder.SetCellValue("offeredge_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferEdge, CallPutType.Put, BuySell.Sell, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 63, LastTradePrice_p.
                matrixBuilder.SetCellValue("LastTradePrice_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradePrice, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 64, LastTradeVolume_p, the outermost put column. nColumnIndex becomes 65
                ' for the strike-level block.
                matrixBuilder.SetCellValue("LastTradeVolume_p", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradeVolume, CallPutType.Put, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1

                ' The columns from here on describe the strike as a whole, so their headers use
                ' CallPutType.NA. The data cells for straddle and these analytics follow in the
                ' same order.
                matrixBuilder.SetCellValue("straddle", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStraddle, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 66, striketwo. Like the centre strike column, its data cell shows the
                ' row's preformatted strike string.
                matrixBuilder.SetCellValue("striketwo", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeTwo, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 67, separatorone. Its data cell is a text item built from a literal empty
                ' string instead of contract data.
                matrixBuilder.SetCellValue("separatorone", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSeparatorOne, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 68, vol. Its data cell is a CellVolatilityItem. It is the only cell in
                ' the row built from oContract.StrikeCash instead of oContract.
                matrixBuilder.SetCellValue("vol", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hVol, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 69, vega. It pairs with ModelOutputType.EV and the False flag.
                matrixBuilder.SetCellValue("vega", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hVega, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 70, vegacash. It pairs with ModelOutputType.EV and the True flag.
                matrixBuilder.SetCellValue("vegacash", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hVegaCash, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 71, oev.
                matrixBuilder.SetCellValue("oev", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOEV, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 72, gamma. Its data cell uses ModelOutputType.Gamma and has no True-flag
                ' companion column.
                matrixBuilder.SetCellValue("gamma", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hGamma, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 73, oeg.
                matrixBuilder.SetCellValue("oeg", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOEG, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 74, theta. It pairs with ModelOutputType.Theta and the False flag.
                matrixBuilder.SetCellValue("theta", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheta, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 75, thetacash. It pairs with ModelOutputType.Theta and the True flag.
                matrixBuilder.SetCellValue("thetacash", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hThetaCash, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 76, oet.
                matrixBuilder.SetCellValue("oet", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOET, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 77, SlopePremium. From here to column 81, each data cell is a
                ' model-output item whose display type has the same name as the header key.
                matrixBuilder.SetCellValue("SlopePremium", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSlopePremium, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 78. The handle is named hStrikeDistPerc, but the key and the data display
                ' type both read StrikeDistancePercentage.
                matrixBuilder.SetCellValue("StrikeDistancePercentage", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeDistPerc, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 79, StrikeStDevDTE.
                matrixBuilder.SetCellValue("StrikeStDevDTE", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeStDevDTE, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 80, StrikeStDev.
                matrixBuilder.SetCellValue("StrikeStDev", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeStDev, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1
                ' Column 81, StrikeRent, the last header statement. nColumnIndex ends at 82, one
                ' past the last column index and equal to the key count.
                matrixBuilder.SetCellValue("StrikeRent", nRowIndex, nColumnIndex) : matrixBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeRent, CallPutType.NA, BuySell.Undefined, nRowIndex + nCurrentRowIndex, nColumnIndex + nCurrentColumnIndex)) : nColumnIndex += 1

                ' Strike rows start at 1 because row 0 is the header. oddEvenIndex is the group
                ' size used for the every-third-row border.
                Dim currentIndex As Integer = 1
                ' This value sets the border spacing. With 5 instead of 3, rows 5, 10 and 15 would
                ' get borders. A value of 0 would make Math.DivRem throw DivideByZeroException,
                ' and the Catch would swallow it before UpdateGrid ran.
                Dim oddEvenIndex As Integer = 3
                ' With no expiry loaded, only the header row is built. UpdateGrid, column tagging
                ' and hiding column 0 still run.
                If moContractExpiry IsNot Nothing Then
                    ' Rows are added in the enumeration order of moContractExpiry, one row per
                    ' ContractExpiryStrike. The sheet does no sorting of its own.
                    For Each oContract As ContractExpiryStrike In moContractExpiry
                        ' Reset on every pass, but DivRem overwrites it through its ByRef output
                        ' argument before it is read.
                        Dim nBaseModIndex As Integer = 0
                        ' DivRem writes the remainder of currentIndex / 3 into nBaseModIndex and
                        ' the quotient is discarded. Rows 1 and 2 give remainders 1 and 2; row 3
                        ' gives 0. So every third strike row (3, 6, 9, ...) gets a bottom border,
                        ' and the header row 0 never does because the loop starts at 1.
                        Math.DivRem(currentIndex, oddEvenIndex, nBaseModIndex)
                        ' Despite its name, this flag depends only on row position, not on any
                        ' strike or price. With seven strikes (rows 1 to 7), it is True for rows 3
                        ' and 6 only. Those two rows are the only ones whose cells get a bottom
                        ' border below.
                        Dim isAtTheMoneyBaseRow As Boolean = nBaseModIndex.Equals(0)
                        ' The strike text is formatted once per row from the call-or-put market
                        ' and its underlying (or itself). It is reused for both the "strike" and
                        ' "striketwo" columns, so the two always show the same string.
                        Dim sDisplayStrikePrice As String = Price.ToStrikeDisplay(oContract.CallOrPutMarket.GetUnderlyingOrSelf, oContract.CallOrPutMarket.StrikePrice)

                        ' Data cells start at column 1, not 0. Column 0 of every strike row is
                        ' left empty and is hidden after the grid is built. The counter restarts
                        ' for each strike, so every row must emit exactly 81 cells, in the same
                        ' order as the header.
                        Dim nCurrentColumColIndex As Integer = 1
                        ' The inventory columns take moAccount, as do the working-order cells.
                        ' Market and model cells take only the dynamic data handler and the
                        ' contract.
                        matrixBuilder.SetCellValue(New CellAccountCPInventory(Grid, moAccount, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.InventoryCallPut, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' The counter now points at column 2, inv_p.
                        nCurrentColumColIndex += 1
                        ' Column 2, the put-side CellAccountCPInventory; the call version sits at
                        ' column 1. On row 3 all three inventory cells also get the dark bottom
                        ' border.
                        matrixBuilder.SetCellValue(New CellAccountCPInventory(Grid, moAccount, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.InventoryCallPut, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 3, invnet.
                        nCurrentColumColIndex += 1
                        ' Column 3. CellAccountNetInventory takes no CallPutType argument,
                        ' matching the NA side of the invnet header.
                        matrixBuilder.SetCellValue(New CellAccountNetInventory(Grid, moAccount, moDynamicDataHandler, oContract, OptionSheetCellItemDisplayType.InventoryNet, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 4, where the call market data begins. From here to
                        ' column 33 every cell takes oContract and CallPutType.Call.
                        nCurrentColumColIndex += 1
                        ' The call side opens with last trade volume, then price, matching the
                        ' header keys LastTradeVolume_c and LastTradePrice_c. This is the reverse
                        ' of the put side's closing pair.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.LastTradedTotalVolume, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 5.
                        nCurrentColumColIndex += 1
                        ' Column 5, LastTradedPrice for the call, under the LastTradePrice_c key.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.LastTradedPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 6.
                        nCurrentColumColIndex += 1
                        ' Column 6, call BidEdge under bidedge_c, the first of the four call bid
                        ' cells (6 to 9).
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.BidEdge, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 7. The display type is BidVolume while the header key at this
                        ' position is bidsize_c. The two are paired only by their shared column
                        ' number.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.BidVolume, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 8, BidVolatility under bidvol_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.BidVolatility, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 9, BidPrice under bidprice_c, closing the call bid block.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.BidPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 10, LastPriceUnderTheo for the call.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.LastPriceUnderTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 11, LastDiffUnderTheo.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.LastDiffUnderTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 12. The SettleLessTheoUnderTheo display type sits under the
                        ' header key SettleLessTheoUnder_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 13, delta_c.
                        nCurrentColumColIndex += 1
                        ' Delta uses ModelOutputType directly, while settle-based model cells use
                        ' OptionSheetCellItemDisplayType. Both kinds go through
                        ' CellModelOutputItem.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionsMath.Util.ModelOutputType.Delta, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 14, where the accent border group begins.
                        nCurrentColumColIndex += 1
                        ' Border style changes here from dark to accent. The settlement and
                        ' open-interest block runs from OpenInterestNetChange through
                        ' SettleLessTheoAtFutSettleOver on each side and uses moAccentBorderStyle,
                        ' so that group stands apart on every third row. Delta just before it
                        ' stays dark.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.OpenInterestNetChange, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 15, OpenInterest under openinterest_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.OpenInterest, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 16, TTV under ttv_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.TTV, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 17, NetChange under netchange_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.NetChange, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 18, SettlementPrice under settlement_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettlementPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 19. SettleVolLessVolAtSettle pairs with the header key
                        ' SettleVolLessTheoVolAtFutSettle_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettleVolLessVolAtSettle, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 20, SettleVol under SettlementVol_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettleVol, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 21. This is one of two CellModelOutputItem cells inside the call
                        ' accent group; the other is TheoAtSettle at column 23. Every other cell
                        ' in columns 14 to 24 is a CellAtTheMoneyStrikeItem.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.VolAtSettle, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 22, under SettleLessTheoAtFutSettleUnder_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 23, TheoAtSettle under TheoAtFutSettle_c.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.TheoAtSettle, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 24, the last call cell whose border uses moAccentBorderStyle.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 25, theo_c.
                        nCurrentColumColIndex += 1
                        ' theo_c returns to the dark border. Everything from here to
                        ' WorkingOrders_c uses moDarkBorderStyle.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionsMath.Util.ModelOutputType.Theo, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 26, SettleLessTheoOverTheo under SettleLessTheoOver_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.SettleLessTheoOverTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 27, LastDiffOverTheo.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.LastDiffOverTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 28, LastPriceOverTheo.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.LastPriceOverTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 29, OfferPrice, the first of the call offer cells (29 to 32).
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.OfferPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 30. OfferVolatility sits under the offervol_c key.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.OfferVolatility, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 31. OfferVolume sits under offersize_c, the same naming split as
                        ' BidVolume and bidsize_c at column 7.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.OfferVolume, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 32, OfferEdge under offeredge_c.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.OfferEdge, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 33. Of the account cell types in the row, only CellAccountItem
                        ' also takes moConfig; the inventory cells at columns 1 to 3 do not.
                        matrixBuilder.SetCellValue(New CellAccountItem(Grid, moAccount, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.WorkingOrders, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 34, the centre strike column. Its position matches the
                        ' index of "strike" in oDisplayedGridColumns.
                        nCurrentColumColIndex += 1
                        ' The centre strike column is built from the preformatted string, not from
                        ' the contract. It carries no call or put side and uses the light border,
                        ' unlike the dark borders on either side.
                        matrixBuilder.SetCellValue(New CellDynamicStyleTextItem(Grid, sDisplayStrikePrice, currentIndex, nCurrentColumColIndex, OptionSheetCellItemDisplayType.Strike, moConfig)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 35, the first put column.
                        nCurrentColumColIndex += 1
                        ' The put side starts here and mirrors the call side around the strike.
                        ' Columns run outward from WorkingOrders_p and bid data to offer data,
                        ' then last trade price and volume. The order is the reverse of the call
                        ' side's settlement block, so the header keys for puts must follow this
                        ' mirrored order, not the call order.
                        matrixBuilder.SetCellValue(New CellAccountItem(Grid, moAccount, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.WorkingOrders, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 36.
                        nCurrentColumColIndex += 1
                        ' Column 36, put BidEdge. The put bid cells (36 to 39) run in the same
                        ' order as the call bid cells at 6 to 9, not in mirror.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.BidEdge, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 37, BidVolume under bidsize_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.BidVolume, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 38, BidVolatility under bidvol_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.BidVolatility, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 39, BidPrice under bidprice_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.BidPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 40. Columns 40 to 42 follow the call order of columns 10 to 12.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.LastPriceUnderTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 41, LastDiffUnderTheo for the put.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.LastDiffUnderTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 42, SettleLessTheoUnderTheo for the put.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 43, theo_p.
                        nCurrentColumColIndex += 1
                        ' theo_p comes right after SettleLessTheoUnder_p, mirroring theo_c's place
                        ' on the call side relative to the accent block. It keeps the dark border,
                        ' and the accent block starts on the next column.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionsMath.Util.ModelOutputType.Theo, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 44, where the put accent border group begins.
                        nCurrentColumColIndex += 1
                        ' The put-side accent block runs from SettleLessTheoAtFutSettleOver_p
                        ' through OpenInterestNetChange_p. It is the reverse of the call-side
                        ' accent block.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 45, TheoAtSettle, one of the two model-output cells in the put
                        ' accent group.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.TheoAtSettle, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 46, under SettleLessTheoAtFutSettleUnder_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 47, VolAtSettle, the second model-output cell of the put accent
                        ' group.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.VolAtSettle, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 48, SettleVol under SettlementVol_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettleVol, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 49, under SettleVolLessTheoVolAtFutSettle_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettleVolLessVolAtSettle, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 50, SettlementPrice under settlement_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettlementPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 51, NetChange.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.NetChange, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 52, TTV.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.TTV, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 53, OpenInterest.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.OpenInterest, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 54, the last put cell whose border uses moAccentBorderStyle.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.OpenInterestNetChange, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 55, delta_p.
                        nCurrentColumColIndex += 1
                        ' delta_p sits after the accent block, mirroring delta_c, and goes back to
                        ' the dark border.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionsMath.Util.ModelOutputType.Delta, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 56.
                        nCurrentColumColIndex += 1
                        ' Column 56. Columns 56 to 58 follow the call order of columns 26 to 28.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.SettleLessTheoOverTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 57, LastDiffOverTheo for the put.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.LastDiffOverTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 58, LastPriceOverTheo for the put.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.LastPriceOverTheo, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 59, OfferPrice. The put offer cells (59 to 62) keep the call
                        ' offer order.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.OfferPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 60, OfferVolatility under offervol_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.OfferVolatility, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 61, OfferVolume under offersize_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.OfferVolume, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 62, OfferEdge under offeredge_p.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.OfferEdge, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 63.
                        nCurrentColumColIndex += 1
                        ' Last trade price then volume, the outermost put columns. They mirror
                        ' LastTradeVolume_c and LastTradePrice_c at the far left of the call side.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.LastTradedPrice, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 64.
                        nCurrentColumColIndex += 1
                        ' Column 64, LastTradedTotalVolume under LastTradeVolume_p, the last cell
                        ' built with CallPutType.Put.
                        matrixBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContract, CallPutType.Put, OptionSheetCellItemDisplayType.LastTradedTotalVolume, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 65, straddle.
                        nCurrentColumColIndex += 1
                        ' The straddle cell is created with CallPutType.Call while its header item
                        ' uses CallPutType.NA. The header and the cell therefore do not share a
                        ' side value.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.Call, OptionSheetCellItemDisplayType.Straddle, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 66.
                        nCurrentColumColIndex += 1
                        ' The second strike column reuses sDisplayStrikePrice with the Strike2
                        ' display type. From here to the end of the row every cell uses
                        ' moLightBorderStyle.
                        matrixBuilder.SetCellValue(New CellDynamicStyleTextItem(Grid, sDisplayStrikePrice, currentIndex, nCurrentColumColIndex, OptionSheetCellItemDisplayType.Strike2, moConfig)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 67.
                        nCurrentColumColIndex += 1
                        ' Column 67. The separator text item is built from a literal empty string
                        ' instead of the strike text.
                        matrixBuilder.SetCellValue(New CellDynamicStyleTextItem(Grid, "", currentIndex, nCurrentColumColIndex, OptionSheetCellItemDisplayType.Seperator, moConfig)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 68.
                        nCurrentColumColIndex += 1
                        ' The volatility cell takes oContract.StrikeCash rather than the contract
                        ' itself, unlike the model-output cells that follow.
                        matrixBuilder.SetCellValue(New CellVolatilityItem(Grid, moDynamicDataHandler, oContract.StrikeCash, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 69.
                        nCurrentColumColIndex += 1
                        ' The vega and vegacash columns both use ModelOutputType.EV. They differ
                        ' only by the Boolean argument: False goes under "vega" and True under
                        ' "vegacash".
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionsMath.Util.ModelOutputType.EV, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 70.
                        nCurrentColumColIndex += 1
                        ' Column 70, vegacash.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionsMath.Util.ModelOutputType.EV, True, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 71.
                        nCurrentColumColIndex += 1
                        ' OEV, OEG and OET are display types, not ModelOutputType values. Each
                        ' follows its matching Greek pair or single Greek, in the header order
                        ' "oev", "oeg", "oet".
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.OEV, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 72.
                        nCurrentColumColIndex += 1
                        ' Column 72, Gamma. Unlike EV and Theta, it appears once, with the False
                        ' flag only.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionsMath.Util.ModelOutputType.Gamma, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 73, OEG.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.OEG, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 74, Theta with the False flag, under theta.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionsMath.Util.ModelOutputType.Theta, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 75.
                        nCurrentColumColIndex += 1
                        ' The same False/True split as EV. Theta with False feeds "theta" and with
                        ' True feeds "thetacash".
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionsMath.Util.ModelOutputType.Theta, True, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' Moves to column 76.
                        nCurrentColumColIndex += 1
                        ' Column 76, OET.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.OET, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 77, SlopePremium.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.SlopePremium, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 78, StrikeDistancePercentage.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.StrikeDistancePercentage, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 79, StrikeStDevDTE.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.StrikeStDevDTE, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 80, StrikeStDev.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.StrikeStDev, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        nCurrentColumColIndex += 1
                        ' Column 81, the last cell of the row, under StrikeRent. On every third
                        ' row its bottom border uses the light style.
                        matrixBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContract, CallPutType.NA, OptionSheetCellItemDisplayType.StrikeRent, False, moConfig, currentIndex, nCurrentColumColIndex)) : If isAtTheMoneyBaseRow Then matrixBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.Bottom, currentIndex, nCurrentColumColIndex)
                        ' After the 81st cell the counter is 82. It is declared inside the loop,
                        ' so the next strike starts again at column 1.
                        nCurrentColumColIndex += 1
                        ' The row counter advances only after all 81 cells. That keeps
                        ' currentIndex equal to the grid row and drives the every-third-row border
                        ' test.
                        currentIndex += 1
                    Next
                End If

                ' Cells are only collected in the matrix builder until this call. Nothing shows in
                ' moGrid before it, so it must come before column tagging and hiding.
                matrixBuilder.UpdateGrid(moGrid)

                ' nIndex walks oDisplayedGridColumns in step with moGrid.Columns. It starts at 0,
                ' so the first grid column gets "tags".
                Dim nIndex As Integer = 0
                ' Each column's Tag is chosen by its position in this enumeration. The keys fit
                ' only if moGrid.Columns enumerates columns in the order the builder placed them.
                For Each column As GridColumn In moGrid.Columns
                    ' Each column's Tag is taken by position from oDisplayedGridColumns, so the
                    ' list order must match the order in which the header and row blocks place
                    ' their cells. The list holds 82 keys and the header builds 82 columns (0
                    ' through 81). If the grid ever has more columns than keys, the indexer throws
                    ' ArgumentOutOfRangeException. The Catch below swallows that, leaving later
                    ' columns untagged and column 0 still visible.
                    column.Tag = oDisplayedGridColumns(nIndex)
                    ' With 82 grid columns, the last pass reads index 81, "StrikeRent", and leaves
                    ' nIndex at 82. If the grid has fewer columns, the trailing keys are never
                    ' used and no error occurs.
                    nIndex += 1
                Next

                ' Hides the "tags" column. It holds only the header label and no data-row cells.
                ' This runs after UpdateGrid and the tag loop, because both walk moGrid.Columns.
                moGrid.Columns(0).Visible = False
            Catch ex As Exception
                ' The exception is passed as the format argument, so the trace shows its text
                ' after "Error:".
                Tracing.ErrorTrace("OptionSheetGridController.BuildVerticalSheet(), Error: {0}", ex)
            End Try
        End Sub

    End Class
End Namespace
