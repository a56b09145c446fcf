' Builds the horizontal option sheet by filling one MatrixBuilder and pushing it into moGrid with
' a single UpdateGrid call. Each field first gets three header entries: a string tag at second
' coordinate 0, an integer label equal to its field index at 1, and a header text item at 2. Then
' each non-Nothing strike in moContractExpiry adds one row of data cells, starting at second
' coordinate 3. The field index on the first coordinate is the only thing tying a data cell to its
' header, so the header pass and the data pass must list fields 1 to 81 in the same order. After
' the update, columns 0 to 2 are pinned left, columns 0 and 1 are hidden, column 2 follows the
' header-description setting, and any exception is traced and swallowed.
Imports DALLEDEX.Utils
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.OptionSheet.CellItems
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet
	Partial Friend Class OptionSheetGridController
		Implements IDisposable

#Region "Functions"

#Region "Build Sheet"
		''' <summary>
		''' Builds the horizontal option sheet
		''' </summary>
		''' <remarks></remarks>
		Private Sub BuildHorizontalSheet()
			' One Try covers the whole build. An exception from any cell constructor, from the
			' strike formatting, or from the grid calls stops the routine at that point. If it
			' happens before UpdateGrid, none of the collected cells reach moGrid.
			Try
				' Cleared before anything else so the grid does not give every column one shared
				' width. Because it runs first, the grid keeps this setting even when a later step
				' throws.
				moGrid.AllColumnsSameWidth = False

				' Cells are only collected in the builder at this stage. moGrid sees none of them
				' until UpdateGrid runs after the strike loop, so the header pass and the data
				' pass can be written in any order relative to the grid.
				Dim oBuilder As New Matrix.MatrixBuilder()
				'--------------------------------------------------------------------------------------------------------
				' Create Column Labels
				'--------------------------------------------------------------------------------------------------------

				Dim iCounterX As Integer = 0
				' iCounterY is never changed, so every header entry is placed at an offset from 0.
				' Row 0 holds tags, row 1 holds labels and row 2 holds headers.
				Dim iCounterY As Integer = 0
				' The label entry for a field goes at second coordinate iCounterY + 1. For field 5
				' that is 0 + 1 = 1, which puts it between the tag at 0 and the header at 2.
				Dim iLabelRowIndex As Integer = 1
				' iBaseIndex is added to iCounterX only for the header items. At 0 it leaves the
				' header in the same first-coordinate slot as its tag and label, e.g. field 7 gets
				' its header at 7 + 0 = 7.
				Dim iBaseIndex As Integer = 0
				' Header items go at second coordinate 2. That is why the data rows below begin at
				' iRow = 3, directly after rows 0, 1 and 2.
				Dim iHeaderRowIndex As Integer = 2
				' Added to iCounterX to form the integer label value. At 0 each label equals its
				' field index, so the labels read 0, 1, 2 … 81 in build order.
				Dim iLabelColumnIndex As Integer = 0

				'--- Build "tags" TAG label row ------------------------------------------------------------------------------------------
				oBuilder.SetCellValue("tags", iCounterX, iCounterY)
				' With iCounterX = 0, the label written at (0, 1) is the integer 0. That makes
				' column 0 the lowest label in the sequence.
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 0 takes a plain CellTextItem with fixed text and no config, call/put or
				' buy/sell arguments. The strike loop starts its cells at first coordinate 1, so
				' this slot gets no data cell and carries only these header entries.
				oBuilder.SetCellValue(New Matrix.CellTextItem("Head", iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "inv_c" Call Inventory column ---------------------------------------------------------------------------------
				iCounterX += 1
				' iCounterX has just become 1, the same value iRowCounter takes for the first data
				' cell of each strike. The inventory cells in the loop therefore sit under these
				' header entries.
				oBuilder.SetCellValue("inv_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' CellBSCPTextItem gets the grid, the config, a header key, a call/put side, a
				' buy/sell side and its position. hInventoryCP is passed again for field 2, and
				' only the CallPutType argument (Call here, Put there) tells the two headers
				' apart.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hInventoryCP, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "inv_p" Put Inventory column ----------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("inv_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 2 reuses hInventoryCP with CallPutType.Put. It matches the second
				' CellAccountCPInventory in the loop, which is also built with Put.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hInventoryCP, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "invnet" Net Inventory column ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("invnet", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 3 passes Na for both call/put and buy/sell. It lines up with
				' CellAccountNetInventory, the one inventory cell in the loop that takes no
				' call/put argument.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hInventoryNet, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "vol" Implied Volatility ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("vol", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 4 pairs with the CellVolatilityItem in the loop. That cell is fed from the
				' strike's StrikeCash rather than from the strike entry itself.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hVol, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "vega" Vega (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("vega", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 5 and 6 both map to Vega model-output cells in the loop. Only the Boolean
				' argument of those cells differs, False for this field and True for field 6.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hVega, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "vegacash" Vega ($) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("vegacash", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 6 is the only header between 5 and 7 with its own key, hVegaCash. Its data
				' cell is the Vega model output built with the Boolean set to True.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hVegaCash, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "oev" Opt. Eff. Vol. (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("oev", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' From field 7 onward, several strike-level fields use modOptions display types
				' instead of OptionsMath model-output types in the data loop. The header side
				' still uses the same CellBSCPTextItem pattern with Na sides.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOEV, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "gamma" Gamma (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("gamma", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hGamma, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "oeg" Opt. Eff. Gamma (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("oeg", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 9 lines up with the OEG data cell. Like field 7, that cell passes a
				' modOptions display type in the same argument slot that fields 8 and 10 fill with
				' an OptionsMath model-output type.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOEG, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "theta" Theta (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("theta", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheta, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "thetacash" Theta ($) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("thetacash", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 11 mirrors field 6: its data cell is the Theta model output with the
				' Boolean set to True, next to field 10, which is built with False.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hThetaCash, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "oet" Opt. Eff. Theta (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("oet", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOET, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SlopePremium" SlopePremium - Strike Distance Nominal (Points) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SlopePremium", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 13 to 17 are strike-level derived figures, each built with Na on both
				' sides. In the loop they are CellModelOutputItem cells with CallPutType.Na and
				' the Boolean False.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSlopePremium, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "StrikeDistancePercentage" StrikeDistancePercentage - Strike Distance Percentage (%) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("StrikeDistancePercentage", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeDistPerc, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "StrikeStDevDTE" StrikeStDevDTE - Strike Distance Number of St Devs by DTE ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("StrikeStDevDTE", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeStDevDTE, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "StrikeStDev" StrikeStDev - Strike Distance Number of Standard Devs ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("StrikeStDev", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeStDev, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "StrikeRent" Strike Rent ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("StrikeRent", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 17 is the last field the loop borders with moLightBorderStyle before the
				' strike column. The call-side block that follows switches to the dark and accent
				' border styles.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeRent, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "strike" Strike ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("strike", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 18 is the strike column. Its data cell is a CellDynamicStyleTextItem
				' holding preformatted strike text, not a cell built from the data handler.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrike, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "WorkingOrders_c" Call Working Orders ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("WorkingOrders_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' hWorkingOrders is shared between this call header at field 19 and the put header
				' at field 51, with the side set by CallPutType. The data cell is a
				' CellAccountItem, the only call-side cell that takes moAccount.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hWorkingOrders, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offeredge_c" Offer Edge (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offeredge_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 20 to 23 are the offer block and the only call headers passed
				' BuySell.Sell. The put-side offer block at 52 to 55 repeats the same keys with
				' Put.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferEdge, OptionsMath.CallPutType.Call, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offersize_c" Offer Size (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offersize_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' The header key here is hOfferSize, and the data cell at the same index uses the
				' OfferVolume display type. Renaming either side means keeping them at the same
				' index.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferSize, OptionsMath.CallPutType.Call, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offervol_c" Offer Vol (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offervol_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 22's header key hOfferVol pairs with the OfferVolatility display type in
				' the loop.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferVol, OptionsMath.CallPutType.Call, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offerprice_c" Offer Price (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offerprice_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferPrice, OptionsMath.CallPutType.Call, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastPriceOverTheo_c" Last minus Theo (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastPriceOverTheo_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Back to BuySell.Na after the offer block. Fields 24 to 42 carry no buy/sell side
				' in their headers.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceOverTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastDiffOverTheo_c" Last minus Theo ($) (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastDiffOverTheo_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffOverTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoOver_c" SettleLessTheoOver_c ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoOver_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 26 is one of the cells the loop borders with moAccentBorderStyle instead
				' of moDarkBorderStyle, while neighbours 24, 25, 27 and 28 are dark.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoOverTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "theo_c" Theo Price (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("theo_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 27 and 28 are the model-output Price and Delta for calls. They are
				' CellModelOutputItem cells in the loop rather than CellAtTheMoneyStrikeItem
				' cells.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "delta_c" Theo Delta (Calls) ------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("delta_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hDelta, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoUnder_c" SettleLessTheoUnder_c
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoUnder_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoUnderTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastDiffUnderTheo_c" + Put ($) (Calls) ------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastDiffUnderTheo_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffUnderTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastPriceUnderTheo_c" + (Call) Last minus Theo (Calls) --------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastPriceUnderTheo_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceUnderTheo, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoAtFutSettleOver_c" SettleLessTheoAtFutSettleOver_c ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoAtFutSettleOver_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' The header key here is the FutSettle-named one, while the data cell at index 32
				' uses the SettleLessTheoAtSettleOverTheoAtSettle display type. Index position is
				' the only link between the two names.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleOverTheoAtFutSettle, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "TheoAtFutSettle_c" TheoAtFutSettle_c ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("TheoAtFutSettle_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoAtFutSettle, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoAtFutSettleUnder_c" SettleLessTheoAtFutSettleUnder_c ------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoAtFutSettleUnder_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleUnderTheoAtFutSettle, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "TheoVolAtFutSettle_c" TheoVolAtFutSettle_c --------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("TheoVolAtFutSettle_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 35 pairs with a CellModelOutputItem of type VolAtSettle. It is the first
				' of a run (35 to 42) that the loop borders entirely with the accent style.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoVolAtFutSettle, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettlementVol_c" Sett Vol -------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettlementVol_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlementVolatility, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleVolLessTheoVolAtFutSettle_c" + Vol ----------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleVolLessTheoVolAtFutSettle_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleVolLessTheoVolAtFutSettle, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "settlement_c" Settlement Price --------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("settlement_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlement, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "netchange_c" Net Change Price --------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("netchange_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' hNetChange is reused for the put side at field 71. The call/put argument is the
				' only difference between the two header items.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hNetChange, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "ttv_c" Change (Calls) --------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("ttv_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTTV, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "openinterest_c" Open Interest (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("openinterest_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' hOI and hOINC (fields 41 and 42) are likewise each shared by one call and one
				' put header.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOI, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "OpenInterestNetChange_c" Open Interest Net Change (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("OpenInterestNetChange_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOINC, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidprice_c" Bid Price (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidprice_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 43 to 46 are the bid block and the only call headers passed BuySell.Buy.
				' They mirror the BuySell.Sell offer block at 20 to 23.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidPrice, OptionsMath.CallPutType.Call, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidvol_c" Bid Vol (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidvol_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidVol, OptionsMath.CallPutType.Call, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidsize_c" Bid Size (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidsize_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' hBidSize pairs with the BidVolume display type at index 45, in the same way
				' hOfferSize pairs with OfferVolume at index 21.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidSize, OptionsMath.CallPutType.Call, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidedge_c" Bid Edge (Calls) ---------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidedge_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidEdge, OptionsMath.CallPutType.Call, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastTradePrice_c" Last Trade Price (Calls) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastTradePrice_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 47 and 48 close the call side. The put side restarts at field 51 with the
				' same keys in the same relative order.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradePrice, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastTradeVolume_c" Last Trade Volume (Calls) ----------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastTradeVolume_c", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradeVolume, OptionsMath.CallPutType.Call, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "striketwo" Strike Two ----------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("striketwo", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 49 is a second strike column. Its data cell reuses the same formatted
				' strike text as field 18.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStrikeTwo, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "separatorone" Separator --------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("separatorone", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 50 separates the call block from the put block. Its data cell is a
				' CellDynamicStyleTextItem with empty text and the Seperator display type.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSeparatorOne, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "WorkingOrders_p" Put Working Orders ------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("WorkingOrders_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' The put block runs from field 51 to field 80, exactly 30 fields like the call
				' block from 19 to 48. Offset by 32, each put header uses the same key as its call
				' counterpart, e.g. 52 and 20 both use hOfferEdge.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hWorkingOrders, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offeredge_p" Offer Edge (Puts) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offeredge_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Put offer headers at 52 to 55 carry BuySell.Sell, mirroring the call offer block
				' 32 fields earlier.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferEdge, OptionsMath.CallPutType.Put, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offersize_p" Offer Size (Puts) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offersize_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferSize, OptionsMath.CallPutType.Put, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offervol_p" Offer Vol (Puts) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offervol_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferVol, OptionsMath.CallPutType.Put, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "offerprice_p" Offer Price (Puts) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("offerprice_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOfferPrice, OptionsMath.CallPutType.Put, BuySell.Sell, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastPriceOverTheo_p" Last minus Theo (Puts) -------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastPriceOverTheo_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceOverTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastDiffOverTheo_p" Last Diff (Puts) -----------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastDiffOverTheo_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffOverTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoOver_p" SettleLessTheoOver_p
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoOver_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoOverTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "theo_p" Theo Price (Puts) -----------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("theo_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 59 and 60 are the put model-output Price and Delta, matching call fields
				' 27 and 28.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "delta_p" Theo Delta (Puts) -----------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("delta_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hDelta, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoUnder_p" SettleLessTheoUnder_p --------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoUnder_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoUnderTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastDiffUnderTheo_p" + Put ($) (Puts) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastDiffUnderTheo_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastDiffUnderTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastPriceUnderTheo_p" + (Puts) Last minus Theo (Puts) ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastPriceUnderTheo_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastPriceUnderTheo, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoAtFutSettleOver_p" SettleLessTheoAtFutSettleOver_p - Over ---------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoAtFutSettleOver_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 64 mirrors call field 32. Its data cell uses the SettleLessTheoAtSettle
				' display type, while the header uses the FutSettle-named key.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleOverTheoAtFutSettle, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "TheoAtFutSettle_p" TheoAtFutSettle_p ----------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("TheoAtFutSettle_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoAtFutSettle, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleLessTheoAtFutSettleUnder_p" SettleLessTheoAtFutSettleUnder_p -------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleLessTheoAtFutSettleUnder_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleLessTheoAtFutSettleUnderTheoAtFutSettle, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "TheoVolAtFutSettle_p" TheoVolAtFutSettle_p --------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("TheoVolAtFutSettle_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTheoVolAtFutSettle, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettlementVol_p" Sett Vol ---------------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettlementVol_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Fields 67 to 74 form the put-side run that the loop borders with the accent
				' style, the counterpart of call fields 35 to 42.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlementVolatility, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "SettleVolLessTheoVolAtFutSettle_p" SettleVolLessTheoVolAtFutSettle_p ------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("SettleVolLessTheoVolAtFutSettle_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettleVolLessTheoVolAtFutSettle, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "settlement_p" Settlement Price (Puts) ---------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("settlement_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hSettlement, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "netchange_p" Net Change (Puts) ----------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("netchange_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hNetChange, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "ttv_p" Change (Puts) --------------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("ttv_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hTTV, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "openinterest_p" Open Interest (Puts) ----------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("openinterest_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOI, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "OpenInterestNetChange_p" Open Interest Net Change (Puts) -------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("OpenInterestNetChange_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hOINC, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidprice_p" Bid Price (Puts) -------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidprice_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Put bid headers at 75 to 78 carry BuySell.Buy, matching call fields 43 to 46.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidPrice, OptionsMath.CallPutType.Put, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidvol_p" Bid Vol (Puts) ------------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidvol_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidVol, OptionsMath.CallPutType.Put, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidsize_p" Bid Size (Puts) ----------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidsize_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidSize, OptionsMath.CallPutType.Put, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "bidedge_p" Bid Edge (Puts) ----------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("bidedge_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hBidEdge, OptionsMath.CallPutType.Put, BuySell.Buy, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastTradePrice_p" Last Trade Price (Puts) -------------------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastTradePrice_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradePrice, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "LastTradeVolume_p" Last Trade Volume (Puts) ---------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("LastTradeVolume_p", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 80 is the last put field. The straddle at 81 is the final field.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hLastTradeVolume, OptionsMath.CallPutType.Put, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))

				'--- Build "straddle" Straddle ---------------------------------------------------------------------------------------------------
				iCounterX += 1
				oBuilder.SetCellValue("straddle", iCounterX, iCounterY)
				oBuilder.SetCellValue(iLabelColumnIndex + iCounterX, iCounterX, iCounterY + iLabelRowIndex)
				' Field 81's header passes CallPutType.Na, but the Straddle data cell in the loop
				' is built with CallPutType.Call. The two do not need matching arguments; they are
				' linked by index alone.
				oBuilder.SetCellValue(New CellBSCPTextItem(Grid, moConfig, hStraddle, OptionsMath.CallPutType.Na, BuySell.Na, iCounterX + iBaseIndex, iCounterY + iHeaderRowIndex))
				' Leaves iCounterX at 82, one past the last header index of 81. This matches the
				' value iRowCounter reaches after the last data cell of each strike.
				iCounterX += 1

				'-------------------------------------------------------------------------------------------------------------------------------------------------

				Dim iRowCounter As Integer = 0
				' Strike rows begin at second coordinate 3 because 0, 1 and 2 are taken by the
				' tag, label and header entries written above.
				Dim iRow As Integer = 3
				' iCellCount is the divisor in the first-row test below and is never changed in
				' this routine.
				Dim iCellCount As Integer = 1
				' Loop to get each strike
				If moContractExpiry IsNot Nothing Then
					' Strike rows appear in the order moContractExpiry enumerates them. A Nothing
					' collection skips the loop and builds a header-only sheet, and UpdateGrid
					' still runs.
					For Each oContractExpiry As ContractExpiryStrike In moContractExpiry
						' Is it the first row
						Dim iRowCheck As Integer = 0
						' DivRem stores iRow mod iCellCount in iRowCheck. With iCellCount at 1 the
						' remainder is 0 for any iRow: for iRow 3, 3 = 3 × 1 + 0.
						Math.DivRem(iRow, iCellCount, iRowCheck)
						Dim bFirstRow As Boolean
						' Because the remainder above is 0, bFirstRow is True on each pass, so
						' each data cell gets a west border. With iCellCount set to n, only rows
						' whose index is a multiple of n would pass, e.g. n = 2 gives rows 4, 6,
						' 8.
						If iRowCheck.Equals(0) Then
							bFirstRow = True
						Else
							bFirstRow = False
						End If

						' Check that the Contract Expiry is not Nothing 
						If oContractExpiry IsNot Nothing Then
							' Build Strike -------------------------------------------------------------------------------------------------------------------------------
							'--- Build CALL Inventory ----------------------------------------------------------------------------------------------------
							Dim sStrikeDisplay As String = Price.ToStrikeDisplay(DirectCast(oContractExpiry.CallOrPutMarket.GetUnderlyingOrSelf(), Price.IMarketConversion), oContractExpiry.CallOrPutMarket.StrikePrice)

							' sStrikeDisplay is computed once per strike, just above, and shared
							' by the Strike and Strike2 cells. DirectCast throws if the
							' underlying-or-self market does not implement
							' Price.IMarketConversion, and that exception ends the whole build in
							' the Catch below. iRowCounter restarts at 1 for each strike so the
							' first cell lands under field 1.
							iRowCounter = 1
							' The call inventory cell takes the account and the dynamic data
							' handler along with the strike entry. It is placed at (1, iRow) to
							' sit under the inv_c header.
							oBuilder.SetCellValue(New CellAccountCPInventory(Grid, moAccount, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.InventoryCallPut, iRowCounter, iRow))
							' The light border style marks the strike-level block, fields 1 to 18,
							' and the strike columns 49 and 50. The side is Matrix.BorderSide.West
							' for each border set in this loop.
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Same cell type as field 1 with CallPutType.Put, at first coordinate
							' 2.
							oBuilder.SetCellValue(New CellAccountCPInventory(Grid, moAccount, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.InventoryCallPut, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' CellAccountNetInventory takes no call/put argument, consistent with
							' field 3's Na header.
							oBuilder.SetCellValue(New CellAccountNetInventory(Grid, moAccount, moDynamicDataHandler, oContractExpiry, modOptions.OptionSheetCellItemDisplayType.InventoryNet, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Only oContractExpiry.StrikeCash is passed here, not the whole strike
							' entry. The argument order also differs from the other cells: the
							' data handler comes before the value and the config after it.
							oBuilder.SetCellValue(New CellVolatilityItem(Grid, moDynamicDataHandler, oContractExpiry.StrikeCash, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The Vega model output is built twice in a row, with the Boolean
							' False here and True next, giving fields 5 and 6.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, OptionsMath.Util.ModelOutputType.Vega, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The True flag is the only difference from the cell before it. It
							' places the second Vega variant under the vegacash header at index 6.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, OptionsMath.Util.ModelOutputType.Vega, True, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Where the Vega cells pass an OptionsMath.Util.ModelOutputType value,
							' this cell passes a modOptions.OptionSheetCellItemDisplayType value
							' in the same argument slot. The OEG, OET, SlopePremium and
							' strike-distance cells do the same.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.OEV, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, OptionsMath.Util.ModelOutputType.Gamma, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.OEG, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Theta repeats the Vega pattern: the Boolean is False here for field
							' 10 and True in the next cell for field 11.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, OptionsMath.Util.ModelOutputType.Theta, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, OptionsMath.Util.ModelOutputType.Theta, True, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.OET, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Fields 13 to 17 are all CellModelOutputItem cells with
							' CallPutType.Na and the Boolean False. Only the display type changes
							' from one to the next.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.SlopePremium, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.StrikeDistancePercentage, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.StrikeStDevDTE, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.StrikeStDev, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Na, modOptions.OptionSheetCellItemDisplayType.StrikeRent, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The strike text cell takes its position before its display type and
							' config, unlike the model-output cells. The text itself was formatted
							' once above via Price.ToStrikeDisplay.
							oBuilder.SetCellValue(New CellDynamicStyleTextItem(Grid, sStrikeDisplay, iRowCounter, iRow, modOptions.OptionSheetCellItemDisplayType.Strike, moConfig))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The call side begins here at field 19. From this point the loop uses
							' moDarkBorderStyle or moAccentBorderStyle, switching to the light
							' style only for fields 49 and 50.
							oBuilder.SetCellValue(New CellAccountItem(Grid, moAccount, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.WorkingOrders, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Market-quote fields use CellAtTheMoneyStrikeItem with a display type
							' and no Boolean flag, unlike the model-output cells.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.OfferEdge, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The OfferVolume display type sits under the offersize_c header, and
							' OfferVolatility next sits under offervol_c. Swapping these two lines
							' would put each value under the other's header.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.OfferVolume, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.OfferVolatility, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.OfferPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.LastPriceOverTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.LastDiffOverTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoOverTheo, moConfig, iRowCounter, iRow))
							' The accent style is used for the settlement-related fields (26, 29,
							' 32, 34 and 35 to 42 on the call side). The quote and theo fields
							' around them stay dark.
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The call theo price and delta are model outputs (Price and Delta),
							' not quote cells. They sit at indices 27 and 28 between two
							' accent-bordered settlement fields.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, OptionsMath.Util.ModelOutputType.Price, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, OptionsMath.Util.ModelOutputType.Delta, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Field 29 takes the accent border like field 26, so the theo and
							' delta pair at 27 and 28 is bracketed by accent borders.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.LastDiffUnderTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.LastPriceUnderTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The display type here is SettleLessTheoAtSettle…, while the header
							' key at index 32 is the FutSettle-named one. The shared index is what
							' links them.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' TheoAtSettle is built as a model-output cell with Call and the
							' Boolean False. It is the one dark-bordered cell in the 32 to 34
							' group.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.TheoAtSettle, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' VolAtSettle starts an accent run through OpenInterestNetChange at
							' 42. It is a model-output cell, while the seven after it are quote
							' cells.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.VolAtSettle, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettleVol, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettleVolLessVolAtSettle, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' Settlement price, net change, TTV, open interest and its net change
							' (fields 38 to 42) all go through CellAtTheMoneyStrikeItem with Call.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.SettlementPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.NetChange, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.TTV, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.OpenInterest, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.OpenInterestNetChange, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The bid block at fields 43 to 46 returns to the dark border,
							' mirroring the offer block at 20 to 23.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.BidPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.BidVolatility, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' BidVolume lines up with the bidsize_c header, just as OfferVolume
							' lines up with offersize_c.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.BidVolume, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.BidEdge, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The last traded price and total volume close the call side at fields
							' 47 and 48.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.LastTradedPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.LastTradedTotalVolume, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The second strike cell reuses sStrikeDisplay with the Strike2
							' display type, so both strike columns show the same text.
							oBuilder.SetCellValue(New CellDynamicStyleTextItem(Grid, sStrikeDisplay, iRowCounter, iRow, modOptions.OptionSheetCellItemDisplayType.Strike2, moConfig))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The separator is a text cell with empty content. Its position at 50
							' is what keeps the put cells aligned under headers 51 to 80.
							oBuilder.SetCellValue(New CellDynamicStyleTextItem(Grid, "", iRowCounter, iRow, modOptions.OptionSheetCellItemDisplayType.Seperator, moConfig))
							If bFirstRow Then oBuilder.SetCellBorder(moLightBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The put side repeats call fields 19 to 48 at indices 51 to 80 with
							' CallPutType.Put. Cell types and border styles follow the same
							' sequence, 32 positions later.
							oBuilder.SetCellValue(New CellAccountItem(Grid, moAccount, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.WorkingOrders, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.OfferEdge, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.OfferVolume, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.OfferVolatility, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.OfferPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.LastPriceOverTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.LastDiffOverTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' As on the call side, settle-less-theo fields take the accent border
							' and the theo price and delta at 59 and 60 stay dark.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoOverTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, OptionsMath.Util.ModelOutputType.Price, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, OptionsMath.Util.ModelOutputType.Delta, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoUnderTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.LastDiffUnderTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.LastPriceUnderTheo, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoAtSettleOverTheoAtSettle, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The put TheoAtSettle at field 65 is the dark-bordered cell among the
							' accent fields 64 and 66, matching call field 33.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.TheoAtSettle, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettleLessTheoAtSettleUnderTheoAtSettle, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The put accent run from field 67 to field 74 mirrors the call run
							' from 35 to 42.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.VolAtSettle, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettleVol, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettleVolLessVolAtSettle, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.SettlementPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.NetChange, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.TTV, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.OpenInterest, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.OpenInterestNetChange, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moAccentBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The put bid block at fields 75 to 78 is dark-bordered, matching call
							' fields 43 to 46.
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.BidPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.BidVolatility, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.BidVolume, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.BidEdge, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.LastTradedPrice, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							oBuilder.SetCellValue(New CellAtTheMoneyStrikeItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Put, modOptions.OptionSheetCellItemDisplayType.LastTradedTotalVolume, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							iRowCounter += 1
							' The straddle is built with CallPutType.Call even though its header
							' at field 81 passes Na. As the last cell, it must stay at index 81 to
							' stay under that header.
							oBuilder.SetCellValue(New CellModelOutputItem(Grid, moDynamicDataHandler, oContractExpiry, OptionsMath.CallPutType.Call, modOptions.OptionSheetCellItemDisplayType.Straddle, False, moConfig, iRowCounter, iRow))
							If bFirstRow Then oBuilder.SetCellBorder(moDarkBorderStyle, Matrix.BorderSide.West, iRowCounter, iRow)
							' After this increment iRowCounter is 82. The following statement
							' advances iRow only inside the Nothing check, so a Nothing entry
							' produces no row and leaves no gap before the next strike.
							iRowCounter += 1
							' ----------------------------------------------------------------------------------------------------------------------------------------------
							iRow += 1
						End If
					Next
				End If

				'--------------------------------------------------------------------------------------------------------  
				' Update the grid with the matrix
				'--------------------------------------------------------------------------------------------------------
				oBuilder.UpdateGrid(moGrid)

				' UpdateGrid has just copied the matrix into moGrid. Columns 0 to 2 carry the same
				' indices as the tag, label and header coordinates, and pinning them left keeps
				' them in place while the strike data scrolls.
				moGrid.Columns(0).FixedLocation = ColumnFixedLocation.Left
				moGrid.Columns(1).FixedLocation = ColumnFixedLocation.Left
				moGrid.Columns(2).FixedLocation = ColumnFixedLocation.Left

				'--------------------------------------------------------------------------------------------------------  
				' Hide all Tag and Label columns
				'--------------------------------------------------------------------------------------------------------
				moGrid.Columns(0).Visible = False
				' Column 1 holds the integer labels, and it is hidden here just after column 0.
				' The labels are the field indices 0 to 81 in build order, so sorting ascending on
				' them matches the order the fields were added.
				moGrid.Columns(1).Visible = False
				' The sort is set on the label column rather than on any data column. Adding a
				' field means giving it the next label value, or its place in the sorted order
				' changes.
				moGrid.Columns(1).SortDirection = SortDirection.Ascending

				'------------------------------------------------------------------------------------------------------------------------------- 
				' Show/hide the header row -- Depending on the header row type
				'-------------------------------------------------------------------------------------------------------------------------------
				If Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.Descriptions <> SheetHeadersDescriptionType.Undefined Then
					' The header column stays visible for any header-description setting other
					' than Undefined. It is read from the shared settings instance each time the
					' sheet is built.
					moGrid.Columns(2).Visible = True
				Else
					' When the description setting is Undefined, the header items written at
					' coordinate 2 are still in the grid, only hidden.
					moGrid.Columns(2).Visible = False
				End If

			Catch Ex As Exception
				' The exception is traced and not rethrown, so callers get no signal that the
				' build failed. Depending on where it failed, the grid either never received the
				' matrix or is missing its column pinning and visibility settings.
				Call Tracing.ErrorTrace("OptionSheetGridController.BuildHorizontalSheet(), Error: {0}", Ex)
			End Try
		End Sub

#End Region

#End Region

	End Class
End Namespace
