' Builds a combined slide report grid: each row is one measure (Delta, Theo P&L, margin and so on)
' at one of four levels, individual option or future month, underlying contract month, underlying
' contract, and portfolio net, with one column per configured slide index. OnInitGrid fills the
' label dictionary and builds the columns. OnGetRowData joins net positions with markets,
' underlyings and accounts, computes per-position results, and groups them into MonthGroupRow,
' ContractMonthGroupRow, ContractGroupRow and PortfolioGroupRow objects. It then appends one
' eleven-slot object array per visible measure through the TryAddRowData overloads. The grid
' handlers read those arrays back: slot 0 names the measure, slot 1 holds the group row that
' supplies each slide cell's text and decides the row tint. Markets not supported are routed to
' the exclusion list instead of the grid.
Imports T4AlgLib.Slide
Imports T4AlgLib.OptionMath
Imports DALLEDEX.T4Grid
Imports System.Xml.Serialization
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Reports.SlideReportCombined
''' <summary>
''' Report rows are plain object arrays in the slot layout declared below; the grid binds each
''' column to a slot, and the formatting, style and hit-test handlers interpret slots 0 and 1
''' directly, so the layout and these handlers must change together.
''' </summary>
Friend Class SlideReportCombined
    Inherits ReportBase

    ''' <summary>
    ''' Slot 0 holds the measure name, such as "Delta" or "Blank_m"; the handlers compare it with
    ''' the Blank names and pass it to the group row to fetch slide values.
    ''' </summary>
    Private Const cName As Integer = 0
    ''' <summary>
    ''' Slot 1 holds the group row object; every slide column is bound to this slot, and its runtime
    ''' type selects the row tint in OnGridCustomCellStyle.
    ''' </summary>
    Private Const cGroupRow As Integer = 1
    ''' <summary>
    ''' Slots 6 to 9 hold the level text, and at most one of them carries text in any row; the Net
    ''' slot gets the localized Net text only on portfolio rows.
    ''' </summary>
    Private Const cNet As Integer = 6
    ''' <summary>
    ''' Filled with the underlying contract ID on ContractGroupRow rows and left empty on every
    ''' other level.
    ''' </summary>
    Private Const cContract As Integer = 7
    ''' <summary>
    ''' Filled with contract ID plus expiry display text on ContractMonthGroupRow rows only.
    ''' </summary>
    Private Const cContractMonth As Integer = 8
    ''' <summary>
    ''' Filled with the Opt or Fut prefix, contract ID and expiry on MonthGroupRow rows only.
    ''' </summary>
    Private Const cMonth As Integer = 9
    ''' <summary>
    ''' Base of the hidden key block; being 0, its first two offsets land on the same slots as cName
    ''' and cGroupRow, so those slots are written twice with equal values and both layouts must stay
    ''' in agreement; offsets 2 to 5 hold the find key, GroupID, GroupID2 and sort value.
    ''' </summary>
    Private Const cGroupRowEx As Integer = 0

    ''' <summary>
    ''' Each color tints both the rows of its level and that level's fixed column in
    ''' OnGridCustomCellStyle, so changing one field changes both places.
    ''' </summary>
    Private moNetColor As System.Drawing.Color = Color.LightGray
    Private moContractColor As System.Drawing.Color = Color.LightGreen
    Private moContractMonthColor As System.Drawing.Color = Color.LightBlue
    Private moMonthColor As System.Drawing.Color = Color.LightYellow

#Region "Add Row Data"

    ''' <summary>
    ''' Portfolio overload: decides visibility (forceshow wins, otherwise the view config decides by
    ''' measure name, and with no view config only forced rows appear) and, when shown, appends an
    ''' eleven-slot row with the localized Net text as level text; the callers in OnGetRowData
    ''' ignore the returned decision.
    ''' </summary>
    Private Function TryAddRowData(ByVal formconfig As Config.AnalyzerFormConfig, ByVal viewconfig As Config.ViewConfig, ByVal name As String, ByVal grouprow As PortfolioGroupRow, ByRef rowdatalist As List(Of Object()), Optional ByVal forceshow As Boolean = False) As Boolean
        Dim show As Boolean = False

        Try
            ' Only the Blank header rows are passed with forceshow, so they appear whatever the
            ' view enables.
            If forceshow Then
                show = forceshow
            ElseIf viewconfig IsNot Nothing Then
                show = viewconfig.IsConfigEnabled(name)
            End If

            ' The Net text becomes this row's Net cell; a non-blank value there is what makes
            ' OnGridCustomCellStyle tint the row gray.
            Dim net As String = ResourceManager.GetResourceString(Me.GetType(), "Net")
            If show Then
                ' New Object(10) gives indices 0 to 10; slots 2 to 5 are filled from the
                ' cGroupRowEx block below and slot 10 takes the label.
                Dim datarow As Object() = New Object(10) {}

                datarow(cName) = name
                datarow(cGroupRow) = grouprow
                datarow(cNet) = net
                datarow(cContract) = ""
                datarow(cContractMonth) = ""
                datarow(cMonth) = ""

                ' GetLabel switches the twelve Greek names to their Weighted labels when
                ' ApplyWeight is set; names with no dictionary entry, such as the Blank ones, come
                ' back as Nothing.
                Dim nameui As String = GetLabel(name, formconfig.ApplyWeight)
                ' Slot 10 is the data index of the Steps column built in OnInitGrid.
                datarow(10) = nameui

                datarow(cGroupRowEx + 0) = name
                datarow(cGroupRowEx + 1) = grouprow
                ' Find key: measure "Delta" on a group row whose UpdateID is 42 gives "Delta_42";
                ' OnInitGrid points the grid's find-data index at this slot, so name and UpdateID
                ' together tell the measure rows of one group row apart.
                datarow(cGroupRowEx + 2) = $"{name}_{grouprow.UpdateID}"
                datarow(cGroupRowEx + 3) = grouprow.GroupID
                datarow(cGroupRowEx + 4) = grouprow.GroupID2
                ' SortValue feeds the SortID column that OnInitGrid sorts ascending, so the order
                ' in which rows are appended is not by itself their display order.
                datarow(cGroupRowEx + 5) = grouprow.SortValue

                ' rowdatalist belongs to the caller; rows accumulate across calls and nothing here
                ' removes them.
                rowdatalist.Add(datarow)
            End If
        Catch ex As Exception
            ' Failures are traced and swallowed so one bad measure does not stop the rest of the
            ' report from being built.
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try

        Return show
    End Function

    ''' <summary>
    ''' Contract overload: same visibility rule and slot layout as the portfolio overload, but the
    ''' level text goes into the Contract slot and is the underlying contract ID.
    ''' </summary>
    Private Function TryAddRowData(ByVal formconfig As Config.AnalyzerFormConfig, ByVal viewconfig As Config.ViewConfig, ByVal name As String, ByVal grouprow As ContractGroupRow, ByRef rowdatalist As List(Of Object()), Optional ByVal forceshow As Boolean = False) As Boolean
        Dim show As Boolean = False

        Try
            If forceshow Then
                show = forceshow
            ElseIf viewconfig IsNot Nothing Then
                show = viewconfig.IsConfigEnabled(name)
            End If

            ' If the contract ID is blank, OnGridCustomCellStyle finds no level text and leaves
            ' the row untinted.
            Dim undcontract As String = grouprow.UndContractID
            If show Then
                Dim datarow As Object() = New Object(10) {}

                datarow(cName) = name
                datarow(cGroupRow) = grouprow
                datarow(cNet) = ""
                ' Only the Contract slot carries text on contract rows; the style handler's row
                ' tint for this level tests this slot.
                datarow(cContract) = undcontract
                datarow(cContractMonth) = ""
                datarow(cMonth) = ""

                Dim nameui As String = GetLabel(name, formconfig.ApplyWeight)
                datarow(10) = nameui

                datarow(cGroupRowEx + 0) = name
                datarow(cGroupRowEx + 1) = grouprow
                datarow(cGroupRowEx + 2) = $"{name}_{grouprow.UpdateID}"
                datarow(cGroupRowEx + 3) = grouprow.GroupID
                datarow(cGroupRowEx + 4) = grouprow.GroupID2
                datarow(cGroupRowEx + 5) = grouprow.SortValue

                rowdatalist.Add(datarow)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try

        Return show
    End Function

    ''' <summary>
    ''' Contract-month overload: same visibility rule and layout, with the level text built from the
    ''' underlying contract ID and underlying expiry.
    ''' </summary>
    Private Function TryAddRowData(ByVal formconfig As Config.AnalyzerFormConfig, ByVal viewconfig As Config.ViewConfig, ByVal name As String, ByVal grouprow As ContractMonthGroupRow, ByRef rowdatalist As List(Of Object()), Optional ByVal forceshow As Boolean = False) As Boolean
        Dim show As Boolean = False

        Try
            If forceshow Then
                show = forceshow
            ElseIf viewconfig IsNot Nothing Then
                show = viewconfig.IsConfigEnabled(name)
            End If

            ' With UndContractID "ABC" and an expiry display text D, the cell reads "ABC D"; the
            ' date text itself comes from GetExpiryDateDisplay.
            Dim undcontractmonth As String = String.Format("{0} {1}", grouprow.UndContractID, GetExpiryDateDisplay(grouprow.UndExpiry))
            If show Then
                Dim datarow As Object() = New Object(10) {}

                datarow(cName) = name
                datarow(cGroupRow) = grouprow
                datarow(cNet) = ""
                datarow(cContract) = ""
                ' Only the ContractMonth slot carries text, which the style handler tests for the
                ' light blue row tint.
                datarow(cContractMonth) = undcontractmonth
                datarow(cMonth) = ""

                Dim nameui As String = GetLabel(name, formconfig.ApplyWeight)
                datarow(10) = nameui

                datarow(cGroupRowEx + 0) = name
                datarow(cGroupRowEx + 1) = grouprow
                datarow(cGroupRowEx + 2) = $"{name}_{grouprow.UpdateID}"
                datarow(cGroupRowEx + 3) = grouprow.GroupID
                datarow(cGroupRowEx + 4) = grouprow.GroupID2
                datarow(cGroupRowEx + 5) = grouprow.SortValue

                rowdatalist.Add(datarow)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try

        Return show
    End Function

    ''' <summary>
    ''' Month overload: same visibility rule and layout, with level text that marks the month as
    ''' option or future and names its contract and expiry.
    ''' </summary>
    Private Function TryAddRowData(ByVal formconfig As Config.AnalyzerFormConfig, ByVal viewconfig As Config.ViewConfig, ByVal name As String, ByVal grouprow As MonthGroupRow, ByRef rowdatalist As List(Of Object()), Optional ByVal forceshow As Boolean = False) As Boolean
        Dim show As Boolean = False

        Try
            If forceshow Then
                show = forceshow
            ElseIf viewconfig IsNot Nothing Then
                show = viewconfig.IsConfigEnabled(name)
            End If

            ' Starts with the Opt text and switches to Fut only for Future, so every other
            ' FutureOption value is labeled as an option.
            Dim fo As String = ResourceManager.GetResourceString(Me.GetType(), "Opt")
            If grouprow.FutureOption = OptionsMath.FutureOptionType.Future Then fo = ResourceManager.GetResourceString(Me.GetType(), "Fut")
            ' A future month with ContractID "ABC" yields the localized Fut text, " - ABC ", then
            ' its expiry display text.
            Dim undcontractmonth As String = String.Format("{0} - {1} {2}", fo, grouprow.ContractID, GetExpiryDateDisplay(grouprow.Expiry))
            If show Then
                Dim datarow As Object() = New Object(10) {}

                datarow(cName) = name
                datarow(cGroupRow) = grouprow
                datarow(cNet) = ""
                datarow(cContract) = ""
                datarow(cContractMonth) = ""
                datarow(cMonth) = undcontractmonth

                Dim nameui As String = GetLabel(name, formconfig.ApplyWeight)
                datarow(10) = nameui

                datarow(cGroupRowEx + 0) = name
                datarow(cGroupRowEx + 1) = grouprow
                datarow(cGroupRowEx + 2) = $"{name}_{grouprow.UpdateID}"
                datarow(cGroupRowEx + 3) = grouprow.GroupID
                datarow(cGroupRowEx + 4) = grouprow.GroupID2
                datarow(cGroupRowEx + 5) = grouprow.SortValue

                rowdatalist.Add(datarow)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try

        Return show
    End Function

#End Region 'Add Row Data

#Region "Labels"

    ''' <summary>
    ''' Maps measure names, the same strings used as row names, to localized labels; InitLabels
    ''' fills it and GetLabel reads it, and the indexer assignments overwrite, so running InitLabels
    ''' again replaces labels rather than failing on duplicate keys.
    ''' </summary>
    Private mdicLabels As New Dictionary(Of String, String)

    ''' <summary>
    ''' The volatility descriptions and the override prefix are read from Config at this moment, so
    ''' label text follows config changes only when OnInitGrid runs again.
    ''' </summary>
    Private Sub InitLabels()
        Try
            Dim volup As String = GetShockMatrixVolatilityDescription(Config, VolShockUpDown.VolUp)
            Dim voldown As String = GetShockMatrixVolatilityDescription(Config, VolShockUpDown.VolDown)
            Dim strAcct As String = ResourceManager.GetResourceString(Me.GetType(), "Acct.")
            Dim strMan As String = ResourceManager.GetResourceString(Me.GetType(), "Man.")
            Dim strPEChange As String = ResourceManager.GetResourceString(Me.GetType(), "PE Change:")
            ' Prefix for the four shock-impact labels: the Acct. text when the override type is
            ' UnderlyingAccountant, the Man. text for any other value.
            Dim strOverride As String = If(Config.PEShockImpactOverrideType = PositionEquityShockImpactOverrideType.UnderlyingAccountant, strAcct, strMan)

            mdicLabels("Reason") = ResourceManager.GetResourceString(Me.GetType(), "Reason")
            mdicLabels("Price") = ResourceManager.GetResourceString(Me.GetType(), "Price")
            mdicLabels("IntervalChange") = ResourceManager.GetResourceString(Me.GetType(), "Interval Change")
            mdicLabels("PriorDayInvTheoPL") = ResourceManager.GetResourceString(Me.GetType(), "Change to Theo P&L: Previous Inventory Only")
            mdicLabels("TodaysInvTheoPL") = ResourceManager.GetResourceString(Me.GetType(), "Change to Theo P&L: Today's Trades Only")
            mdicLabels("TheoPL") = ResourceManager.GetResourceString(Me.GetType(), "Change to Theo P&L")
            mdicLabels("PLChange") = ResourceManager.GetResourceString(Me.GetType(), "Change to Theo P&L Change")

            ' The shock-up and shock-down labels append the config-derived volatility description
            ' to one shared localized prefix, separated by a space.
            mdicLabels("PositionEquityShockUp") = String.Format("{0} {1}", ResourceManager.GetResourceString(Me.GetType(), "PE: Shock Matrix of Slide and "), volup)
            mdicLabels("PositionEquity") = ResourceManager.GetResourceString(Me.GetType(), "PE Shock Matrix: Slide")
            mdicLabels("PositionEquityShockDown") = String.Format("{0} {1}", ResourceManager.GetResourceString(Me.GetType(), "PE: Shock Matrix of Slide and "), voldown)
            mdicLabels("PositionEquitySlideAndShockUpChange") = String.Format("{0} {1} {2}", strPEChange, ResourceManager.GetResourceString(Me.GetType(), "Shock Matrix of Slide and"), volup)
            mdicLabels("PositionEquityShockUpChange") = String.Format("{0} {1} {2}", strPEChange, ResourceManager.GetResourceString(Me.GetType(), "Shock Matrix of "), volup)
            mdicLabels("PositionEquityChange") = String.Format("{0} {1}", strPEChange, ResourceManager.GetResourceString(Me.GetType(), "Shock Matrix of Slide"))
            mdicLabels("PositionEquityShockDownChange") = String.Format("{0} {1} {2}", strPEChange, ResourceManager.GetResourceString(Me.GetType(), "Shock Matrix of "), voldown)
            mdicLabels("PositionEquitySlideAndShockDownChange") = String.Format("{0} {1} {2}", strPEChange, ResourceManager.GetResourceString(Me.GetType(), "Shock Matrix of Slide and"), voldown)
            mdicLabels("PositionEquityChangeAtExpiration") = String.Format("{0} {1}", strPEChange, ResourceManager.GetResourceString(Me.GetType(), "at Expiration: Slide"))
            mdicLabels("PositionEquityAtExpiration") = ResourceManager.GetResourceString(Me.GetType(), "PE at Expiration: Slide")
            ' With UnderlyingAccountant selected this reads the PE Change text, the Acct. text and
            ' the shock-impact text joined by single spaces.
            mdicLabels("PEChangeShockImpactUndUpVolUp") = String.Format("{0} {1} {2}", strPEChange, strOverride, ResourceManager.GetResourceString(Me.GetType(), "Shock Impact Und. Up Vol. Up"))
            mdicLabels("PEChangeShockImpactUndUpVolDown") = String.Format("{0} {1} {2}", strPEChange, strOverride, ResourceManager.GetResourceString(Me.GetType(), "Shock Impact Und. Up Vol. Down"))
            mdicLabels("PEChangeShockImpactUndDownVolUp") = String.Format("{0} {1} {2}", strPEChange, strOverride, ResourceManager.GetResourceString(Me.GetType(), "Shock Impact Und. Down Vol. Up"))
            mdicLabels("PEChangeShockImpactUndDownVolDown") = String.Format("{0} {1} {2}", strPEChange, strOverride, ResourceManager.GetResourceString(Me.GetType(), "Shock Impact Und. Down Vol. Down"))

            ' Margin labels; OnGetRowData requests these six measures only on portfolio rows.
            mdicLabels("MaintenanceMarginUVS") = ResourceManager.GetResourceString(Me.GetType(), "EMM Upper Variance Scan")
            mdicLabels("MaintenanceMargin") = ResourceManager.GetResourceString(Me.GetType(), "EMM (Est. Maintanence Margin)")
            mdicLabels("MaintenanceMarginLVS") = ResourceManager.GetResourceString(Me.GetType(), "EMM Lower Variance Scan")
            mdicLabels("InitialMarginUVS") = ResourceManager.GetResourceString(Me.GetType(), "EIM Higher Variance Scan")
            mdicLabels("InitialMargin") = ResourceManager.GetResourceString(Me.GetType(), "EIM (Est. Initial Margin)")
            mdicLabels("InitialMarginLVS") = ResourceManager.GetResourceString(Me.GetType(), "EIM Lower Variance Scan")

            ' Plain Greek labels; the twelve with a Weighted counterpart below are swapped by
            ' GetLabel when weighting applies, while OET has no weighted form.
            mdicLabels("OET") = ResourceManager.GetResourceString(Me.GetType(), "OET")
            mdicLabels("Delta") = ResourceManager.GetResourceString(Me.GetType(), "Delta")
            mdicLabels("ExpiryDelta") = ResourceManager.GetResourceString(Me.GetType(), "Expiry Delta")
            mdicLabels("Vega") = ResourceManager.GetResourceString(Me.GetType(), "Vega$")
            mdicLabels("Gamma") = ResourceManager.GetResourceString(Me.GetType(), "Gamma")
            mdicLabels("Theta") = ResourceManager.GetResourceString(Me.GetType(), "Theta$")
            mdicLabels("OEV") = ResourceManager.GetResourceString(Me.GetType(), "OEV")
            mdicLabels("OEG") = ResourceManager.GetResourceString(Me.GetType(), "OEG")
            mdicLabels("DeltaTime") = ResourceManager.GetResourceString(Me.GetType(), "DeltaTime")
            mdicLabels("VegaTime") = ResourceManager.GetResourceString(Me.GetType(), "Vega$Time")
            mdicLabels("DeltaVol") = ResourceManager.GetResourceString(Me.GetType(), "DeltaVol")
            mdicLabels("VegaVol") = ResourceManager.GetResourceString(Me.GetType(), "Vega$Vol")
            mdicLabels("DeltaInterestRate") = ResourceManager.GetResourceString(Me.GetType(), "DeltaInterestRate")
            mdicLabels("NetOptionCountUpside") = ResourceManager.GetResourceString(Me.GetType(), "Upside Net Option Count")
            mdicLabels("NetOptionCountDownside") = ResourceManager.GetResourceString(Me.GetType(), "Downside Net Option Count")
            mdicLabels("NetOptionCountAboveUnderlying") = ResourceManager.GetResourceString(Me.GetType(), "Above Underlying Net Option Count")
            mdicLabels("NetOptionCountBelowUnderlying") = ResourceManager.GetResourceString(Me.GetType(), "Below Underlying Net Option Count")
            mdicLabels("NetOptionCount") = ResourceManager.GetResourceString(Me.GetType(), "Net Option Count")
            mdicLabels("SkewRiskCashUpside") = ResourceManager.GetResourceString(Me.GetType(), "Upside Skew Risk $")
            mdicLabels("SkewRiskCashDownside") = ResourceManager.GetResourceString(Me.GetType(), "Downside Skew Risk $")
            mdicLabels("SkewRiskDeltaUpside") = ResourceManager.GetResourceString(Me.GetType(), "Upside Skew Risk Delta")
            mdicLabels("SkewRiskDeltaDownside") = ResourceManager.GetResourceString(Me.GetType(), "Downside Skew Risk Delta")
            mdicLabels("SkewRiskVegaUpside") = ResourceManager.GetResourceString(Me.GetType(), "Upside Skew Risk Vega$")
            mdicLabels("SkewRiskVegaDownside") = ResourceManager.GetResourceString(Me.GetType(), "Downside Skew Risk Vega$")

            ' Reached only through the prefix GetLabel builds, so each key here must equal
            ' "Weighted" plus a name listed in GetLabel's Case.
            mdicLabels("WeightedDelta") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Delta")
            mdicLabels("WeightedExpiryDelta") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Expiry Delta")
            mdicLabels("WeightedVega") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Vega$")
            mdicLabels("WeightedGamma") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Gamma")
            mdicLabels("WeightedTheta") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Theta$")
            mdicLabels("WeightedOEV") = ResourceManager.GetResourceString(Me.GetType(), "Weighted OEV")
            mdicLabels("WeightedOEG") = ResourceManager.GetResourceString(Me.GetType(), "Weighted OEG")
            mdicLabels("WeightedDeltaTime") = ResourceManager.GetResourceString(Me.GetType(), "Weighted DeltaTime")
            mdicLabels("WeightedVegaTime") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Vega$Time")
            mdicLabels("WeightedDeltaVol") = ResourceManager.GetResourceString(Me.GetType(), "Weighted DeltaVol")
            mdicLabels("WeightedVegaVol") = ResourceManager.GetResourceString(Me.GetType(), "Weighted Vega$Vol")
            mdicLabels("WeightedDeltaInterestRate") = ResourceManager.GetResourceString(Me.GetType(), "Weighted DeltaInterestRate")
        Catch ex As Exception
            ' If a resource lookup throws, the labels assigned before it stay and later keys are
            ' missing, and GetLabel returns Nothing for those.
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a measure name to its label: ("Delta", True) looks up "WeightedDelta" and returns
    ''' the Weighted Delta text, ("OET", True) stays on "OET" because OET is not in the Case list,
    ''' and ("Blank_c", False) finds no entry.
    ''' </summary>
    Public Function GetLabel(ByVal name As String, ByVal weighted As Boolean) As String
        Dim nameui As String = ""

        Try
            Dim colname As String = name

            If weighted Then
                Select Case name
                    ' Only these twelve names have weighted entries in InitLabels; adding a name
                    ' here without its dictionary entry makes its label Nothing.
                    Case "Delta", "ExpiryDelta", "Vega", "Gamma", "Theta", "OEV", "OEG", "DeltaTime", "VegaTime", "DeltaVol", "VegaVol", "DeltaInterestRate"
                        colname = $"Weighted{colname}"
                End Select
            End If

            ' TryGetValue writes its out argument even on a miss, so an unknown name returns
            ' Nothing rather than the empty string set above.
            mdicLabels.TryGetValue(colname, nameui)
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try

        Return nameui
    End Function
#End Region 'Labels

#Region "Grid"
    ''' <summary>
    ''' Rebuilds the whole column set: labels first, then four key columns, five pinned text columns
    ''' and one slide column per configured index, all inside BeginUpdate and EndUpdate.
    ''' </summary>
    Public Overloads Overrides Sub OnInitGrid()
        Try
            ' Labels must exist before OnGetRowData runs, since every TryAddRowData call reads
            ' them through GetLabel.
            InitLabels()

            Grid.BeginUpdate()

            Grid.DefaultGridStyles.ColumnHeader.TextAlignment = TextAlignment.MiddleCenter

            Dim cols As New List(Of GridColumn)()
            Dim hidecol As Boolean = False

            ' The four key columns bind to slots 2 to 5 and are created with width 0; SortID is
            ' the one the grid is later sorted on.
            cols.Add(New GridColumn("UpdateID", "UpdateID", cGroupRowEx + 2, FormatType.Text, "", hidecol, 0))
            Dim gm As GridColumn = New GridColumn("GroupID", "GroupID", cGroupRowEx + 3, FormatType.Text, "", hidecol, 0)
            cols.Add(gm)
            Dim gc As GridColumn = New GridColumn("GroupID2", "GroupID2", cGroupRowEx + 4, FormatType.Text, "", hidecol, 0)
            cols.Add(gc)
            Dim sortid As GridColumn = New GridColumn("SortID", ResourceManager.GetResourceString(Me.GetType(), "SortID"), cGroupRowEx + 5, FormatType.Text, "", hidecol, 0)
            cols.Add(sortid)
            ' Level columns bind to slots 6 to 9 and show the level text TryAddRowData wrote;
            ' their background comes from OnGridCustomCellStyle.
            Dim net As GridColumn = New GridColumn("Net", "Net", cNet, FormatType.Text, "", True, 85)
            cols.Add(net)
            Dim con As GridColumn = New GridColumn("Contract", "Con", cContract, FormatType.Text, "", True, 85)
            cols.Add(con)
            Dim conmonth As GridColumn = New GridColumn("Contract_Month", "ConMonth", cContractMonth, FormatType.Text, "", True, 85)
            cols.Add(conmonth)
            Dim month As GridColumn = New GridColumn("Month", "Month", cMonth, FormatType.Text, "", True, 85)
            cols.Add(month)
            ' Bound to slot 10, which holds the label GetLabel returned for the row's measure.
            Dim labels As GridColumn = New GridColumn("Label", "Steps", 10, FormatType.Text, "", True, 85)
            cols.Add(labels)

            ' Reading this before ClearColumns carries the previous slide column width into the
            ' new columns. 60 applies on first init, when the grid has no slide column yet.
            Dim colwidth As Integer = 60
            For Each col As GridColumn In Grid.Columns
                If IsNumeric(col.Tag) Then
                    colwidth = col.Width
                    Exit For
                End If
            Next

            ' Both bounds are inclusive; if the low index exceeds the high one the loop adds no
            ' slide columns.
            Dim lowidx As Integer = Config.GetSlideLowIndex()
            Dim highidx As Integer = Config.GetSlideHighIndex()

            For i As Integer = lowidx To highidx
                ' Each slide column binds to slot 1 and keeps its index in Tag, which the
                ' formatting handler uses to ask the group row for a value; bounds -3 to 3 give
                ' seven columns captioned -3, -2, -1, blank, 1, 2, 3.
                Dim scol As GridColumn = New GridColumn(String.Format("Slide_{0}", i), If(i = 0, "", i.ToString()), 1, FormatType.Text, "", True, colwidth)
                scol.Tag = i
                With scol.Style
                    .TextAlignment = TextAlignment.MiddleCenter
                    ' Index 0 has a blank caption and is the only bold column.
                    If i = 0 Then .FontStyle = FontStyle.Bold
                End With
                cols.Add(scol)
            Next

            ' The old columns are cleared only after the loop above has read the previous slide
            ' width from them.
            Grid.ClearColumns()
            Grid.AddColumns(cols.ToArray())

            ' After this sort, SortValue in slot 5 rather than append order decides where each row
            ' appears.
            Grid.SortColumn(sortid, SortDirection.Ascending, True)

            ' Slot 2 holds the name and UpdateID key written by TryAddRowData.
            Grid.SetFindDataIndex(cGroupRowEx + 2)

            For Each col As GridColumn In Grid.Columns
                If col.FormatType = FormatType.Decimal Then
                    col.Style.TextAlignment = TextAlignment.MiddleRight
                End If
            Next

            ' Pinned on the left so the level and label columns stay in view while the slide
            ' columns scroll.
            net.FixedLocation = ColumnFixedLocation.Left
            con.FixedLocation = ColumnFixedLocation.Left
            conmonth.FixedLocation = ColumnFixedLocation.Left
            month.FixedLocation = ColumnFixedLocation.Left
            labels.FixedLocation = ColumnFixedLocation.Left

            ' Each level column is shown unless its Hide setting is set; OnGetRowData skips that
            ' level's rows under the same settings.
            month.Visible = Not Config.HideCSRMonth
            conmonth.Visible = Not Config.HideCSRContractMonth
            con.Visible = Not Config.HideCSRContract
            ' Net stays visible when the three other level columns are hidden, so at least one
            ' level column always shows; OnGetRowData uses this same condition for portfolio rows,
            ' and the two must change together.
            net.Visible = (Not Config.HideCSRNet OrElse Config.HideCSRContract AndAlso Config.HideCSRContractMonth AndAlso Config.HideCSRMonth)
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        Finally
            ' EndUpdate in Finally keeps the BeginUpdate above paired even when a step throws.
            Grid.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Builds every row array of the report; un_scr_acc_join computes the per-position results, and
    ''' every grouping below reads from it. LINQ query expressions are deferred, so the join and its
    ''' Create calls run whenever a sequence built on it is enumerated, mainly in the For Each loops
    ''' below, once for each sequence that enumerates it.
    ''' </summary>
    Public Overloads Overrides Sub OnGetRowData(ByRef reportrowdata As System.Collections.Generic.List(Of Object()), ByRef reportrowdataex As System.Collections.Generic.IEnumerable(Of ExclusionRow))
        Try
            Dim perftimer As New PerformanceTimer(True)
            Dim perfdetails As New List(Of String)()

            ' With no grid, or a disposed form, no rows are built, though the timing check at the
            ' end still runs.
            If Grid IsNot Nothing AndAlso Not IsDisposed Then
                ' Inner joins drop a position with no matching market, underlying or account;
                ' inside the anonymous object the results chain, intervals feeding AFC results and
                ' both feeding slide, delta and margin results, so these members must keep their
                ' order.
                Dim un_scr_acc_join = From n In D.NetPos
                                      Join m In D.Markets On n.MarketID Equals m.MarketID
                                      Join u In D.UndMarkets On m.UndMarketID Equals u.uMarketID
                                      Join a In D.Accounts On n.AccountID Equals a.AccountID
                                      Select New With {
                                          .AccountID = a.AccountID,
                                          .AccountNumber = a.AccountNumber,
                                          .Market = m,
                                          .Und = u,
                                          .SlideIntervals = SlideIntervals.CreateSlideIntervalChangeResults(u, Config),
                                          .AFCResults = AFCResults.CreateAFCResults(.SlideIntervals, m, u, Config),
                                          .SlideResults = SlideResults.CreateSlideResults(.SlideIntervals, a, n, m, u, .AFCResults, Config),
                                          .DeltaResults = DeltaResults.CreateDeltaResults(.SlideIntervals, n, m, u, .AFCResults, Config),
                                          .MarginResults = MarginResults.CreateMarginResults(.SlideIntervals, n, m, u, .AFCResults, Config),
                                          .MaintToInitialPerc = .Und.GetMaintToInitialPerc(a.MarginType),
                                          .Supported = RecordSupported.CreateRecordSupported(m)
                                      }

                ' Since queries are deferred, the marks up to H mostly bracket query construction,
                ' and evaluation time falls in the row-building loops the later marks bracket.
                perfdetails.Add($"A: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' One MonthGroupRow per distinct key; Group By compares every key member with
                ' Equals, so rows merge only where underlying, market fields, DTE, intervals, AFC
                ' results and Supported all compare equal. In the Aggregate lambda, v is the
                ' running total seeded with a new SlideResults and acc is the current join row.
                Dim markets = From q In un_scr_acc_join
                              Group q By Und = q.Und,
                                         ExchangeID = q.Market.ExchangeID,
                                         ExchangeDesription = q.Market.ExchangeDesription,
                                         ContractID = q.Market.ContractID,
                                         ContractDescription = q.Market.ContractDescription,
                                         FutureOption = q.Market.FutureOption,
                                         Expiry = q.Market.Expiry,
                                         DTE = GetMarketDTE(q.Market.Market, Config),
                                         SlideIntervals = q.SlideIntervals,
                                         AFCResults = q.AFCResults,
                                         Supported = q.Supported
                                      Into Group
                              Where Not Supported.IsNotSupported
                              Select New MonthGroupRow(Und, ExchangeID, ContractID, FutureOption, Expiry, DTE, SlideIntervals, Group.Aggregate(New SlideResults(), Function(v, acc) SlideResults.Sum(acc.SlideResults, v)), AFCResults, Supported)

                perfdetails.Add($"B: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Contract-month level: groups by underlying with its intervals, AFC results and
                ' Supported and sums slide results; unsupported groups drop out here and appear
                ' only in the exclusion list.
                Dim contractsmonths = From q In un_scr_acc_join
                                      Group q By Und = q.Und,
                                                 SlideIntervals = q.SlideIntervals,
                                                 AFCResults = q.AFCResults,
                                                 Supported = q.Supported
                                              Into Group
                                      Where Not Supported.IsNotSupported
                                      Select New ContractMonthGroupRow(Und, SlideIntervals, Group.Aggregate(New SlideResults(), Function(v, acc) SlideResults.Sum(acc.SlideResults, v)), AFCResults, Supported)

                perfdetails.Add($"C: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Per underlying contract and expiry: delta results summed with ContractMonthSum,
                ' margin results with Sum, and plain averages of MaintToInitialPerc and spread
                ' charge over the group's rows.
                Dim contracts = From q In un_scr_acc_join
                                Group q By uExchangeID = q.Und.uExchangeID,
                                           uContractID = q.Und.uContractID,
                                           uExpiry = q.Und.uExpiry,
                                           Supported = q.Supported
                                        Into Group
                                Where Not Supported.IsNotSupported
                                Select New With {
                                    .UndExchangeID = uExchangeID,
                                    .UndContractID = uContractID,
                                    .Expiry = uExpiry,
                                    .DeltaResults = Group.Aggregate(New DeltaResults(), Function(v, acc) DeltaResults.ContractMonthSum(acc.DeltaResults, v)),
                                    .MarginResults = Group.Aggregate(New MarginResults(), Function(v, acc) MarginResults.Sum(acc.MarginResults, v)),
                                    .MaintToInitialPerc = Group.Average(Function(p) p.MaintToInitialPerc),
                                    .SpreadCharge = Group.Average(Function(s) s.Und.uSpreadCharge)
                                }

                perfdetails.Add($"D: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Rolls expiries up to contracts with ContractSum, then Update applies the
                ' combined delta, ratio and spread charge to the summed margin. The averages here
                ' are averages of per-expiry averages: an expiry averaging 0.8 over three rows and
                ' one at 0.6 over one row give 0.7, not the 0.75 of all four rows.
                Dim undcontractsums = From q In contracts
                                      Group q By UndExchangeID = q.UndExchangeID,
                                                 UndContractID = q.UndContractID
                                              Into Group
                                      Select New With {
                                          .UndExchangeID = UndExchangeID,
                                          .UndContractID = UndContractID,
                                          .DeltaResults = Group.Aggregate(New DeltaResults(), Function(v, acc) DeltaResults.ContractSum(acc.DeltaResults, v)),
                                          .MaintToInitialPerc = Group.Average(Function(p) p.MaintToInitialPerc),
                                          .SpreadCharge = Group.Average(Function(s) s.SpreadCharge),
                                          .MarginResults = Group.Aggregate(New MarginResults(), Function(v, acc) MarginResults.Sum(acc.MarginResults, v)).Update(.DeltaResults, .MaintToInitialPerc, .SpreadCharge)
                                      }

                perfdetails.Add($"E: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' The contract level also groups by Supported and drops unsupported groups. A
                ' contract whose markets differ in Supported therefore yields one group per
                ' distinct value.
                Dim undcontracts = From q In un_scr_acc_join
                                   Group q By uExchangeID = q.Und.uExchangeID,
                                              uContractID = q.Und.uContractID,
                                              uContractDescription = q.Und.uContractDescription,
                                              Supported = q.Supported
                                           Into Group
                                   Where Not Supported.IsNotSupported
                                   Select New ContractGroupRow(uExchangeID, uContractID, uContractDescription,
                                                               Group.Aggregate(New SlideResults(), Function(v, acc) SlideResults.Sum(acc.SlideResults, v)),
                                                               Group.Aggregate(New MarginResults(), Function(v, acc) MarginResults.Sum(acc.MarginResults, v)),
                                                               Group.Average(Function(p) p.MaintToInitialPerc),
                                                               Group.Average(Function(s) s.Und.uSpreadCharge),
                                                               Supported)

                ' Contract rows built just above keep their plain margin sum; the adjusted margin
                ' is attached in the join that follows.
                perfdetails.Add($"F: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' The inner join gives each contract row the margin from undcontractsums, matched
                ' on exchange and contract; only pos reads this joined sequence, while the
                ' contract rows added later come from undcontracts.
                Dim undcontracts_joint = From q In undcontracts
                                         Join d In undcontractsums
                                         On q.UndExchangeID Equals d.UndExchangeID And q.UndContractID Equals d.UndContractID
                                         Select New ContractGroupRow(q.UndExchangeID, q.UndContractID, q.UndContractDescription, q.SlideResults, d.MarginResults, q.MaintToInitialPerc, q.SpreadCharge, q.Supported)

                perfdetails.Add($"G: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' One PortfolioGroupRow per distinct supported Supported value, each summing the
                ' slide and margin results of its contract rows with the same Aggregate lambda
                ' order as above.
                Dim pos = From q In undcontracts_joint
                          Group q By Supported = q.Supported Into Group
                          Where Not Supported.IsNotSupported
                          Select New PortfolioGroupRow(Group.Aggregate(New SlideResults(), Function(v, acc) SlideResults.Sum(acc.SlideResults, v)),
                                                       Group.Aggregate(New MarginResults(), Function(v, acc) MarginResults.Sum(acc.MarginResults, v)),
                                                       Supported)

                perfdetails.Add($"H: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Exclusions: one MarketExclusionRow per distinct underlying, market and Supported
                ' whose Supported reports not supported, passed back through the ByRef parameter.
                reportrowdataex = (From q In un_scr_acc_join
                                   Group q By Und = q.Und, Market = q.Market, Supported = q.Supported Into Group
                                   Where Supported.IsNotSupported
                                   Select New MarketExclusionRow(Market, Und, Supported, "")
                                   ).Distinct

                perfdetails.Add($"I: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' A Nothing view leaves only the forced Blank header rows, because TryAddRowData
                ' shows nothing unforced without a view.
                Dim view As Config.ViewConfig = SharedSettingsHost.Instance.PortfolioViews.GetView(Config.ViewID)

                perfdetails.Add($"J: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Month blocks: each month starts with a forced Blank_m row followed by the
                ' measures the view enables; futures get a short list, options the full list, and
                ' any other FutureOption value gets only the blank row.
                If Not Config.HideCSRMonth Then
                    For Each m In markets
                        TryAddRowData(Config, view, "Blank_m", m, reportrowdata, True)

                        ' Futures get the P&L rows, the slide PE change and Delta only.
                        If m.FutureOption = OptionsMath.FutureOptionType.Future Then
                            ' Price and IntervalChange go on month rows only when the
                            ' contract-month level is hidden; otherwise the contract-month rows
                            ' carry them.
                            If Config.HideCSRContractMonth Then
                                TryAddRowData(Config, view, "Price", m, reportrowdata)
                                TryAddRowData(Config, view, "IntervalChange", m, reportrowdata)
                            End If

                            TryAddRowData(Config, view, "PriorDayInvTheoPL", m, reportrowdata)
                            TryAddRowData(Config, view, "TodaysInvTheoPL", m, reportrowdata)
                            TryAddRowData(Config, view, "TheoPL", m, reportrowdata)
                            TryAddRowData(Config, view, "PLChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityChange", m, reportrowdata)
                            TryAddRowData(Config, view, "Delta", m, reportrowdata)
                        ElseIf m.FutureOption = OptionsMath.FutureOptionType.Option Then
                            If Config.HideCSRContractMonth Then
                                TryAddRowData(Config, view, "Price", m, reportrowdata)
                                TryAddRowData(Config, view, "IntervalChange", m, reportrowdata)
                            End If

                            TryAddRowData(Config, view, "PriorDayInvTheoPL", m, reportrowdata)
                            TryAddRowData(Config, view, "TodaysInvTheoPL", m, reportrowdata)
                            TryAddRowData(Config, view, "TheoPL", m, reportrowdata)
                            TryAddRowData(Config, view, "PLChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityShockUp", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquity", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityShockDown", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquitySlideAndShockUpChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityShockUpChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityShockDownChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquitySlideAndShockDownChange", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityChangeAtExpiration", m, reportrowdata)
                            TryAddRowData(Config, view, "PositionEquityAtExpiration", m, reportrowdata)
                            ' These four shock-impact measures are requested on option month rows
                            ' and on no other level.
                            TryAddRowData(Config, view, "PEChangeShockImpactUndUpVolUp", m, reportrowdata)
                            TryAddRowData(Config, view, "PEChangeShockImpactUndUpVolDown", m, reportrowdata)
                            TryAddRowData(Config, view, "PEChangeShockImpactUndDownVolUp", m, reportrowdata)
                            TryAddRowData(Config, view, "PEChangeShockImpactUndDownVolDown", m, reportrowdata)
                            TryAddRowData(Config, view, "Delta", m, reportrowdata)
                            TryAddRowData(Config, view, "ExpiryDelta", m, reportrowdata)
                            TryAddRowData(Config, view, "Vega", m, reportrowdata)
                            TryAddRowData(Config, view, "Gamma", m, reportrowdata)
                            TryAddRowData(Config, view, "Theta", m, reportrowdata)
                            TryAddRowData(Config, view, "OEV", m, reportrowdata)
                            TryAddRowData(Config, view, "OEG", m, reportrowdata)
                            TryAddRowData(Config, view, "OET", m, reportrowdata)
                            TryAddRowData(Config, view, "DeltaTime", m, reportrowdata)
                            TryAddRowData(Config, view, "VegaTime", m, reportrowdata)
                            TryAddRowData(Config, view, "DeltaVol", m, reportrowdata)
                            TryAddRowData(Config, view, "VegaVol", m, reportrowdata)
                            TryAddRowData(Config, view, "DeltaInterestRate", m, reportrowdata)
                            TryAddRowData(Config, view, "NetOptionCountUpside", m, reportrowdata)
                            TryAddRowData(Config, view, "NetOptionCountDownside", m, reportrowdata)
                            TryAddRowData(Config, view, "NetOptionCount", m, reportrowdata)
                            TryAddRowData(Config, view, "NetOptionCountAboveUnderlying", m, reportrowdata)
                            TryAddRowData(Config, view, "NetOptionCountBelowUnderlying", m, reportrowdata)
                            TryAddRowData(Config, view, "SkewRiskCashUpside", m, reportrowdata)
                            TryAddRowData(Config, view, "SkewRiskCashDownside", m, reportrowdata)
                            TryAddRowData(Config, view, "SkewRiskDeltaUpside", m, reportrowdata)
                            TryAddRowData(Config, view, "SkewRiskDeltaDownside", m, reportrowdata)
                            TryAddRowData(Config, view, "SkewRiskVegaUpside", m, reportrowdata)
                            TryAddRowData(Config, view, "SkewRiskVegaDownside", m, reportrowdata)
                        End If
                    Next
                End If

                perfdetails.Add($"K: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Contract-month blocks, each headed by a forced Blank_cm row, always carry Price
                ' and IntervalChange plus the full measure list without the shock-impact rows.
                If Not Config.HideCSRContractMonth Then
                    For Each cm In contractsmonths
                        TryAddRowData(Config, view, "Blank_cm", cm, reportrowdata, True)
                        TryAddRowData(Config, view, "Price", cm, reportrowdata)
                        TryAddRowData(Config, view, "IntervalChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PriorDayInvTheoPL", cm, reportrowdata)
                        TryAddRowData(Config, view, "TodaysInvTheoPL", cm, reportrowdata)
                        TryAddRowData(Config, view, "TheoPL", cm, reportrowdata)
                        TryAddRowData(Config, view, "PLChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockUp", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquity", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockDown", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquitySlideAndShockUpChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockUpChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockDownChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquitySlideAndShockDownChange", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityChangeAtExpiration", cm, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityAtExpiration", cm, reportrowdata)
                        TryAddRowData(Config, view, "Delta", cm, reportrowdata)
                        TryAddRowData(Config, view, "ExpiryDelta", cm, reportrowdata)
                        TryAddRowData(Config, view, "Vega", cm, reportrowdata)
                        TryAddRowData(Config, view, "Gamma", cm, reportrowdata)
                        TryAddRowData(Config, view, "Theta", cm, reportrowdata)
                        TryAddRowData(Config, view, "OEV", cm, reportrowdata)
                        TryAddRowData(Config, view, "OEG", cm, reportrowdata)
                        TryAddRowData(Config, view, "OET", cm, reportrowdata)
                        TryAddRowData(Config, view, "DeltaTime", cm, reportrowdata)
                        TryAddRowData(Config, view, "VegaTime", cm, reportrowdata)
                        TryAddRowData(Config, view, "DeltaVol", cm, reportrowdata)
                        TryAddRowData(Config, view, "VegaVol", cm, reportrowdata)
                        TryAddRowData(Config, view, "DeltaInterestRate", cm, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountUpside", cm, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountDownside", cm, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCount", cm, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountAboveUnderlying", cm, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountBelowUnderlying", cm, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskCashUpside", cm, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskCashDownside", cm, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskDeltaUpside", cm, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskDeltaDownside", cm, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskVegaUpside", cm, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskVegaDownside", cm, reportrowdata)
                    Next
                End If

                perfdetails.Add($"L: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Contract blocks, headed by Blank_c, omit Price and IntervalChange and iterate
                ' undcontracts rather than the joined sequence.
                If Not Config.HideCSRContract Then
                    For Each c In undcontracts
                        TryAddRowData(Config, view, "Blank_c", c, reportrowdata, True)
                        TryAddRowData(Config, view, "PriorDayInvTheoPL", c, reportrowdata)
                        TryAddRowData(Config, view, "TodaysInvTheoPL", c, reportrowdata)
                        TryAddRowData(Config, view, "TheoPL", c, reportrowdata)
                        TryAddRowData(Config, view, "PLChange", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockUp", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquity", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockDown", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquitySlideAndShockUpChange", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockUpChange", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityChange", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockDownChange", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquitySlideAndShockDownChange", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityChangeAtExpiration", c, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityAtExpiration", c, reportrowdata)
                        TryAddRowData(Config, view, "Delta", c, reportrowdata)
                        TryAddRowData(Config, view, "ExpiryDelta", c, reportrowdata)
                        TryAddRowData(Config, view, "Vega", c, reportrowdata)
                        TryAddRowData(Config, view, "Gamma", c, reportrowdata)
                        TryAddRowData(Config, view, "Theta", c, reportrowdata)
                        TryAddRowData(Config, view, "OEV", c, reportrowdata)
                        TryAddRowData(Config, view, "OEG", c, reportrowdata)
                        TryAddRowData(Config, view, "OET", c, reportrowdata)
                        TryAddRowData(Config, view, "DeltaTime", c, reportrowdata)
                        TryAddRowData(Config, view, "VegaTime", c, reportrowdata)
                        TryAddRowData(Config, view, "DeltaVol", c, reportrowdata)
                        TryAddRowData(Config, view, "VegaVol", c, reportrowdata)
                        TryAddRowData(Config, view, "DeltaInterestRate", c, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountUpside", c, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountDownside", c, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCount", c, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountAboveUnderlying", c, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountBelowUnderlying", c, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskCashUpside", c, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskCashDownside", c, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskDeltaUpside", c, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskDeltaDownside", c, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskVegaUpside", c, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskVegaDownside", c, reportrowdata)
                    Next
                End If

                perfdetails.Add($"M: {perftimer.StopMilliseconds():#,###,##0.0}ms")

                ' Portfolio rows have no blank header and are the only level with the six margin
                ' measures; this condition mirrors the Net column visibility in OnInitGrid.
                If Not Config.HideCSRNet OrElse (Config.HideCSRContract AndAlso Config.HideCSRContractMonth AndAlso Config.HideCSRMonth) Then
                    For Each p In pos
                        TryAddRowData(Config, view, "PriorDayInvTheoPL", p, reportrowdata)
                        TryAddRowData(Config, view, "TodaysInvTheoPL", p, reportrowdata)
                        TryAddRowData(Config, view, "TheoPL", p, reportrowdata)
                        TryAddRowData(Config, view, "PLChange", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockUp", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquity", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockDown", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquitySlideAndShockUpChange", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockUpChange", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityChange", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityShockDownChange", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquitySlideAndShockDownChange", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityChangeAtExpiration", p, reportrowdata)
                        TryAddRowData(Config, view, "PositionEquityAtExpiration", p, reportrowdata)
                        ' Margin measures are requested only here, at portfolio level.
                        TryAddRowData(Config, view, "MaintenanceMarginUVS", p, reportrowdata)
                        TryAddRowData(Config, view, "MaintenanceMargin", p, reportrowdata)
                        TryAddRowData(Config, view, "MaintenanceMarginLVS", p, reportrowdata)
                        TryAddRowData(Config, view, "InitialMarginUVS", p, reportrowdata)
                        TryAddRowData(Config, view, "InitialMargin", p, reportrowdata)
                        TryAddRowData(Config, view, "InitialMarginLVS", p, reportrowdata)
                        TryAddRowData(Config, view, "Delta", p, reportrowdata)
                        TryAddRowData(Config, view, "ExpiryDelta", p, reportrowdata)
                        TryAddRowData(Config, view, "Vega", p, reportrowdata)
                        TryAddRowData(Config, view, "Gamma", p, reportrowdata)
                        TryAddRowData(Config, view, "Theta", p, reportrowdata)
                        TryAddRowData(Config, view, "OEV", p, reportrowdata)
                        TryAddRowData(Config, view, "OEG", p, reportrowdata)
                        TryAddRowData(Config, view, "OET", p, reportrowdata)
                        TryAddRowData(Config, view, "DeltaTime", p, reportrowdata)
                        TryAddRowData(Config, view, "VegaTime", p, reportrowdata)
                        TryAddRowData(Config, view, "DeltaVol", p, reportrowdata)
                        TryAddRowData(Config, view, "VegaVol", p, reportrowdata)
                        TryAddRowData(Config, view, "DeltaInterestRate", p, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountUpside", p, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountDownside", p, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCount", p, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountAboveUnderlying", p, reportrowdata)
                        TryAddRowData(Config, view, "NetOptionCountBelowUnderlying", p, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskCashUpside", p, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskCashDownside", p, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskDeltaUpside", p, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskDeltaDownside", p, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskVegaUpside", p, reportrowdata)
                        TryAddRowData(Config, view, "SkewRiskVegaDownside", p, reportrowdata)
                    Next
                End If

                perfdetails.Add($"N: {perftimer.StopMilliseconds():#,###,##0.0}ms")
            End If

            ' Logs only slow runs: over 1000 ms under Error, over 100 under Warning, over 10 under
            ' T4Screen, and nothing at 10 ms or less; a 250 ms run logs a Warning with the step
            ' marks and D.Stats().
            Dim durationms As Decimal = perftimer.StopMilliseconds()
            If durationms > 1000D Then
                Trace.WriteLine($"SlideReportCombined::OnGetRowData duration: {durationms:#,###,##0.0}ms, Details: {String.Join(", ", perfdetails)}, Stats: {D.Stats()}", "Error")
            ElseIf durationms > 100D Then
                Trace.WriteLine($"SlideReportCombined::OnGetRowData duration: {durationms:#,###,##0.0}ms, Details: {String.Join(", ", perfdetails)}, Stats: {D.Stats()}", "Warning")
            ElseIf durationms > 10D Then
                Trace.WriteLine($"SlideReportCombined::OnGetRowData duration: {durationms:#,###,##0.0}ms, Details: {String.Join(", ", perfdetails)}, Stats: {D.Stats()}", "T4Screen")
            End If

        Catch ex As Exception
            ' Any failure is traced; rows already appended stay in reportrowdata.
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Supplies cell text: Blank header rows show only their SortID cell, slide columns ask the
    ''' row's group object for the value at the column's slide index, a Details column shows the
    ''' unsupported detail of a portfolio row, and other columns keep the text the grid derives from
    ''' their bound slot.
    ''' </summary>
    Public Overloads Overrides Sub OnGridCustomFormatCellDisplayText(ByVal sender As System.Object, ByVal e As CustomFormatTextEventArgs)
        Try
            Dim name As String = TryCast(e.Row.RowData(cName), String)

            ' Any name containing "Blank" counts, which covers the Blank_m, Blank_cm and Blank_c
            ' header rows.
            If name.Contains("Blank") Then
                If e.Column.Name <> "SortID" Then e.FormattedValue = ""

            Else

                ' Shows Supported.Detail for a row whose Supported reports not supported and an
                ' empty cell otherwise.
                If e.Column.Name = "Details" Then
                    Dim pos As PortfolioGroupRow = TryCast(e.Row.RowData(cGroupRow), PortfolioGroupRow)
                    If pos.Supported.IsNotSupported Then
                        e.FormattedValue = pos.Supported.Detail
                    Else
                        e.FormattedValue = ""
                    End If
                ElseIf IsNumeric(e.Column.Tag) Then
                    Dim value As String = ""
                    Dim valueexists As Boolean = False
                    ' Tag holds the slide index set in OnInitGrid; row "Delta" in the column
                    ' tagged -2 calls TryGetValueDisplay("Delta", -2, value) and shows value, or
                    ' an empty cell when it reports none.
                    Dim idx As Integer = CInt(e.Column.Tag)
                    ' Rows whose slot 1 is not a GroupRowBase keep the grid's default text for the
                    ' slide cell.
                    Dim gr As GroupRowBase = TryCast(e.Row.RowData(cGroupRow), GroupRowBase)
                    If gr IsNot Nothing Then
                        valueexists = gr.TryGetValueDisplay(name, idx, value)
                        If valueexists Then
                            e.FormattedValue = value
                        Else
                            e.FormattedValue = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try
    End Sub

    Public Overloads Overrides Sub OnGridCustomCellStyle(ByVal sender As System.Object, ByVal e As CustomCellStyleEventArgs)
        ' The base style is applied first, so the tints below override it.
        MyBase.OnGridCustomCellStyle(sender, e)

        Try
            Dim name As String = TryCast(e.Row.RowData(cName), String)
            ' Compared by exact type, so a subclass of these row types matches none of the
            ' row-tint branches.
            Dim rowtype As Type = (e.Row(cGroupRow)).[GetType]()

            ' Row tint: a row takes its level color when its own level slot has text and it is not
            ' that level's blank row; portfolio rows carry the Net text, so they are gray whenever
            ' that localized text is non-blank.
            If rowtype = GetType(PortfolioGroupRow) Then
                If Not String.IsNullOrWhiteSpace(CType(e.Row(cNet), String)) AndAlso name <> "Blank_p" Then e.Style.BackColor = moNetColor
            ElseIf rowtype = GetType(ContractGroupRow) Then
                If Not String.IsNullOrWhiteSpace(CType(e.Row(cContract), String)) AndAlso name <> "Blank_c" Then e.Style.BackColor = moContractColor
            ElseIf rowtype = GetType(ContractMonthGroupRow) Then
                If Not String.IsNullOrWhiteSpace(CType(e.Row(cContractMonth), String)) AndAlso name <> "Blank_cm" Then e.Style.BackColor = moContractMonthColor
            ElseIf rowtype = GetType(MonthGroupRow) Then
                If Not String.IsNullOrWhiteSpace(CType(e.Row(cMonth), String)) AndAlso name <> "Blank_m" Then e.Style.BackColor = moMonthColor
            End If

            ' Column tint: the Net column is gray on every row, blank rows included; the other
            ' level columns are tinted only on rows of their own level that are not blank headers,
            ' tested with TypeOf so subclasses also match.
            Select Case e.Column.Name
                Case "Net"
                    e.Style.BackColor = moNetColor
                Case "Contract"
                    If TypeOf e.Row(cGroupRow) Is ContractGroupRow AndAlso name <> "Blank_c" Then e.Style.BackColor = moContractColor
                Case "Contract_Month"
                    If TypeOf e.Row(cGroupRow) Is ContractMonthGroupRow AndAlso name <> "Blank_cm" Then e.Style.BackColor = moContractMonthColor
                Case "Month"
                    If TypeOf e.Row(cGroupRow) Is MonthGroupRow AndAlso name <> "Blank_m" Then e.Style.BackColor = moMonthColor
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' This report always asks for underlying subscriptions.
    ''' </summary>
    Public Overloads Overrides Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
        required = True
    End Sub

    ''' <summary>
    ''' Answers hit-test queries only for month rows; any other row returns False. The branch is
    ''' chosen by the runtime type of the incoming value, so String and SlideResults callers must
    ''' pass a non-Nothing value, since TypeOf Nothing Is String is False and nothing would match.
    ''' </summary>
    Public Overloads Overrides Function TryGetHitTestValue(Of T)(ByVal row As GridRow, ByVal col As GridColumn, ByVal name As String, ByRef value As T) As Boolean
        Dim valueexists As Boolean = False

        Try
            If row IsNot Nothing Then
                Dim mgr As MonthGroupRow = TryCast(row.RowData(cGroupRow), MonthGroupRow)
                ' Slot 0 always holds the measure name written by TryAddRowData.
                Dim rowname As String = row.RowData(cName).ToString()

                If mgr IsNot Nothing Then
                    Dim outval As Object = value
                    Select Case True
                        Case TypeOf value Is String
                            Select Case name
                                Case "RowName"
                                    outval = rowname
                                    valueexists = True

                                ' The ModelBuilder values are given only for option months; for a
                                ' future month these names return False and value is left
                                ' unchanged.
                                Case "ExchangeID_ModelBuilder"
                                    If mgr.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        outval = mgr.ExchangeID
                                        valueexists = True
                                    End If
                                Case "ContractID_ModelBuilder"
                                    If mgr.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        outval = mgr.ContractID
                                        valueexists = True
                                    End If
                            End Select
                        ' Integer and enum values are boxed, so these branches match even when the
                        ' caller passes the default value.
                        Case TypeOf value Is Integer
                            Select Case name
                                Case "Expiry_ModelBuilder"
                                    If mgr.FutureOption = OptionsMath.FutureOptionType.Option Then
                                        outval = mgr.Expiry
                                        valueexists = True
                                    End If
                            End Select
                        Case TypeOf value Is SlideResults
                            Select Case name
                                Case "SlideResults"
                                    outval = mgr.SlideResults
                                    valueexists = True
                            End Select
                        Case TypeOf value Is OptionsMath.FutureOptionType
                            Select Case name
                                Case "FutureOption"
                                    outval = mgr.FutureOption
                                    valueexists = True
                            End Select

                    End Select
                    ' DirectCast from Object performs no conversion: outval must already be a T at
                    ' run time, so Expiry_ModelBuilder needs mgr.Expiry to be an Integer.
                    If valueexists Then value = DirectCast(outval, T)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.[Error], ex, "", "")
        End Try

        ' True only when a value was written into value.
        Return valueexists
    End Function

#End Region 'Grid
End Class 'SlideReportCombined
End Namespace
