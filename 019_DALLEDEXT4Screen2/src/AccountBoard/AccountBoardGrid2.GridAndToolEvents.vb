' Event handlers for the account board grid and its tool strip: they decide which rows are
' visible, how cells are formatted, colored and drawn, and which account and contract are selected
' from mouse input. Grid rows come in two levels: rows with a one-element RowAddress hold account
' data, and rows with a two-element address hold position data under an account. Each row's
' RowData is an object array read at fixed indices, and the account ID sits at index 17 on account
' rows and at index 3 on position rows. Filtering reads shared state (meAccountViewType,
' mblnFilterFirm, mstrFirm and the search and favorites controls), so every control that changes
' that state calls pgAccounts.BeginUpdateFilterSort to make the grid filter again. Mouse handling
' updates moSelectedAccount, which the row-style handler then uses to choose highlight colors.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.StackedGrid
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Chart.Util
Imports System.Drawing.Drawing2D
Imports DALLEDEX.APIPlus.ContractDisplay
Imports DALLEDEX.APIPlus.Extensions


Namespace AccountBoard

    Partial Public Class AccountBoardGrid2
        Inherits ctlCoreBase
        Implements IConfigHost
        Implements ISettings

#Region "Private Method"
        ''' <summary>
        ''' Runs once per row and hides the row by setting e.Filtered to True. An account row is
        ''' tested in this order: the view type, then the firm, then the search text, then
        ''' favorites. Each later test runs only while the row is still visible. A position row is
        ''' tested only on its own flag and the view type. Any exception is traced, and the row
        ''' keeps whatever Filtered value it had when the exception was thrown.
        ''' </summary>
        Private Sub pgAccounts_CustomFilterRow(sender As Object, e As StackedGridCustomFilterRowEventArgs) Handles pgAccounts.CustomFilterRow
            Try
                ' The view-type tests run only when the control is not disposed and
                ' GlobalCore.Accounts exists. The firm, search and favorites block further down is
                ' outside this If, so it still runs for account rows when these guards fail.
                If Not mblnDisposed AndAlso e.ViewRow.RowAddress.Length = 1 AndAlso (Not GlobalCore.Accounts Is Nothing) Then
                    Dim strAcctID As String = CStr(CType(e.ViewRow.RowData, Object())(17))
                    ' oAccount is used only by the position-based views and by HasTraded. Every
                    ' other view reads values straight from the row array.
                    Dim oAccount As Account = GlobalCore.Accounts(strAcctID)

                    ' Each Case either hides the row and returns at once, or falls through to
                    ' EXITHERE and leaves the row visible. The All view imposes no condition.
                    Select Case meAccountViewType
                        Case Definitions.AccountViewType.All

                        ' The PL value is read from index 6. NegPL keeps only values strictly
                        ' below zero, so a PL of exactly 0 is hidden.
                        Case Definitions.AccountViewType.NegPL
                            Dim pl As Double = CDbl(CType(e.ViewRow.RowData, Object())(6))
                            If pl >= 0 Then
                                e.Filtered = True
                                Return
                            End If
                        ' NoPL keeps only rows whose PL is exactly zero. For example, 0.01 is
                        ' hidden.
                        Case Definitions.AccountViewType.NoPL
                            Dim pl As Double = CDbl(CType(e.ViewRow.RowData, Object())(6))
                            If Not pl = 0 Then
                                e.Filtered = True
                                Return
                            End If
                        ' PosPL keeps only values strictly above zero. A PL of 0 is hidden here as
                        ' well.
                        Case Definitions.AccountViewType.PosPL
                            Dim pl As Double = CDbl(CType(e.ViewRow.RowData, Object())(6))
                            If pl <= 0 Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.Blocked
                            ' The status is text at index 10, converted to AccountStatus by
                            ' GetEnumValue with 0 passed as the third argument. Blocked keeps
                            ' accounts that are either buy-restricted or sell-restricted.
                            Dim status = CType(GetEnumValue(CStr(CType(e.ViewRow.RowData, Object())(10)), GetType(AccountStatus), 0), AccountStatus)
                            If Not (status = AccountStatus.Buy_restr OrElse status = AccountStatus.Sell_restr) Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.Disabled
                            ' Disabled keeps only No_trading accounts, parsed from index 10 in the
                            ' same way as the other status views.
                            Dim status = CType(GetEnumValue(CStr(CType(e.ViewRow.RowData, Object())(10)), GetType(AccountStatus), 0), AccountStatus)
                            If Not status = AccountStatus.No_trading Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.Unrestricted
                            ' Unrestricted keeps only accounts whose parsed status is exactly
                            ' Unrestricted.
                            Dim status = CType(GetEnumValue(CStr(CType(e.ViewRow.RowData, Object())(10)), GetType(AccountStatus), 0), AccountStatus)
                            If Not status = AccountStatus.Unrestricted Then
                                e.Filtered = True
                                Return
                            End If

                        ' The row is kept if any position has working buys, working sells or a
                        ' non-zero net. The GoTo skips the hide-and-return that follows the loop.
                        ' An account with no positions is hidden.
                        Case Definitions.AccountViewType.ActivePosition
                            For Each oPosition As Position In oAccount.Positions
                                If oPosition.WorkingBuys > 0 OrElse oPosition.WorkingSells > 0 OrElse oPosition.Net <> 0 Then
                                    GoTo EXITHERE
                                End If
                            Next
                            e.Filtered = True
                            Return
                        Case Definitions.AccountViewType.OpenPosition
                            ' OpenPosition keeps the account only if some position has a non-zero
                            ' net. Working orders alone do not count.
                            For Each oPosition As Position In oAccount.Positions
                                If oPosition.Net <> 0 Then
                                    GoTo EXITHERE
                                End If
                            Next
                            e.Filtered = True
                            Return
                        Case Definitions.AccountViewType.NoPosition
                            ' NoPosition hides the account as soon as one position has a non-zero
                            ' net. An account with no positions, or with only flat ones, stays
                            ' visible.
                            For Each oPosition As Position In oAccount.Positions
                                If oPosition.Net <> 0 Then
                                    e.Filtered = True
                                    Return
                                End If
                            Next
                        Case Definitions.AccountViewType.HasTraded
                            ' HasTraded depends only on the account's HasOrders flag and ignores
                            ' the row data.
                            If Not oAccount.HasOrders Then
                                e.Filtered = True
                                Return
                            End If

                        Case Definitions.AccountViewType.WarningsAll
                            ' The summary warning is at index 23. For example, a warning of 40 on
                            ' an Unrestricted account stays visible, while the same warning on a
                            ' No_trading account is hidden.
                            Dim intAccountWarning As Integer = CInt(CType(e.ViewRow.RowData, Object())(23))
                            Dim status = CType(GetEnumValue(CStr(CType(e.ViewRow.RowData, Object())(10)), GetType(AccountStatus), 0), AccountStatus)
                            '" Check if summary warning level > 0 and account is not disabled"
                            If intAccountWarning <= 0 OrElse status = AccountStatus.No_trading Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.WarningsThreshold
                            ' Example: a summary warning of 60 with a threshold of 50 at index 27
                            ' stays visible, a warning of 40 is hidden, and a threshold of 0 hides
                            ' the row whatever the warning is.
                            Dim intAccountWarning As Integer = CInt(CType(e.ViewRow.RowData, Object())(23))
                            Dim intWarningThreshold As Integer = CInt(CType(e.ViewRow.RowData, Object())(27))
                            '" Check if summary warning level >= Threshold level and threshold > 0"
                            If intAccountWarning < intWarningThreshold OrElse intWarningThreshold <= 0 Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.WarningsMargin
                            ' The margin warning is at index 19 and its threshold at index 24,
                            ' using the same rule as the threshold view: a warning below the
                            ' threshold, or a threshold of 0 or less, hides the row.
                            Dim intAccountWarning As Integer = CInt(CType(e.ViewRow.RowData, Object())(19))
                            Dim intWarningThreshold As Integer = CInt(CType(e.ViewRow.RowData, Object())(24))
                            If intAccountWarning < intWarningThreshold OrElse intWarningThreshold <= 0 Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.WarningsPL
                            ' WarningsPL compares the PL warning level at index 20 against the PL
                            ' threshold at index 25, in the same way as the margin and LL views.
                            Dim intAccountWarning As Integer = CInt(CType(e.ViewRow.RowData, Object())(20))
                            Dim intWarningThreshold As Integer = CInt(CType(e.ViewRow.RowData, Object())(25))
                            If intAccountWarning < intWarningThreshold OrElse intWarningThreshold <= 0 Then
                                e.Filtered = True
                                Return
                            End If

                        Case Definitions.AccountViewType.WarningsLL
                            ' The LL view compares the warning at index 21 with the threshold at
                            ' index 26.
                            Dim intAccountWarning As Integer = CInt(CType(e.ViewRow.RowData, Object())(21))
                            Dim intWarningThreshold As Integer = CInt(CType(e.ViewRow.RowData, Object())(26))
                            If intAccountWarning < intWarningThreshold OrElse intWarningThreshold <= 0 Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.WarningsEquity

                            ' The equity view compares the warning at index 76 with the threshold
                            ' at index 77, again hiding rows with a non-positive threshold.
                            Dim intAccountWarning As Integer = CInt(CType(e.ViewRow.RowData, Object())(76))
                            Dim intWarningThreshold As Integer = CInt(CType(e.ViewRow.RowData, Object())(77))
                            If intAccountWarning < intWarningThreshold OrElse intWarningThreshold <= 0 Then
                                e.Filtered = True
                                Return
                            End If

                        Case Definitions.AccountViewType.ByProfile
                            ' Index 29 must hold an AccountMode value for DirectCast to succeed.
                            ' Only accounts in the Default mode stay visible.
                            Dim eMode = DirectCast(CType(e.ViewRow.RowData, Object())(29), AccountMode)
                            If Not eMode = AccountMode.Default Then
                                e.Filtered = True
                                Return
                            End If

                    End Select

' Reached both by falling out of the Select and by the GoTo jumps from the position loops. The
' trace line is written only in beta builds.
EXITHERE:
                    If APIPlus.Settings.IsBeta Then
                        System.Diagnostics.Trace.WriteLine(String.Format("pgAccounts_CustomFilterRow RowAddress.Count = 1 ViewType={0} Filtered={1}", meAccountViewType.ToString, e.Filtered.ToString), "AccountBoard")
                    End If

                ElseIf e.ViewRow.RowAddress.Length = 2 Then

                    ' A position row is hidden unless its index 2 value converts to True. The If
                    ' operator turns a Nothing value into False before CBool runs.
                    If Not CBool(If(CType(e.ViewRow.RowData, Object())(2), False)) Then
                        e.Filtered = True
                        Return
                    End If

                    ' Position rows are tested on their own columns: working buys at 13, working
                    ' sells at 14 and net at 10. View types not listed here put no condition on
                    ' position rows beyond the flag at index 2.
                    Select Case meAccountViewType
                        Case Definitions.AccountViewType.All

                        Case Definitions.AccountViewType.ActivePosition
                            Dim intWorkingBuy As Integer = CInt(CType(e.ViewRow.RowData, Object())(13))
                            Dim intWorkingSell As Integer = CInt(CType(e.ViewRow.RowData, Object())(14))
                            Dim intNet As Integer = CInt(CType(e.ViewRow.RowData, Object())(10))
                            If intWorkingBuy = 0 AndAlso intWorkingSell = 0 AndAlso intNet = 0 Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.OpenPosition
                            Dim intNet As Integer = CInt(CType(e.ViewRow.RowData, Object())(10))
                            If intNet = 0 Then
                                e.Filtered = True
                                Return
                            End If
                        Case Definitions.AccountViewType.NoPosition
                            Dim intNet As Integer = CInt(CType(e.ViewRow.RowData, Object())(10))
                            If intNet <> 0 Then
                                e.Filtered = True
                                Return
                            End If
                    End Select

                    If APIPlus.Settings.IsBeta Then
                        System.Diagnostics.Trace.WriteLine(String.Format("pgAccounts_CustomFilterRow RowAddress.Length = 2 ViewType={0} Filtered={1}", meAccountViewType.ToString, e.Filtered.ToString), "AccountBoard")
                    End If
                End If

                ' The firm, search and favorites filters apply only to account rows. Position rows
                ' are never tested against them.
                If e.ViewRow.RowAddress.Length = 1 Then
                    If mblnFilterFirm AndAlso Not e.Filtered Then
                        Dim sFirm As String = CType(e.ViewRow.RowData, Object())(18).ToString
                        ' String.CompareTo performs a culture-sensitive comparison, and any
                        ' non-zero result hides the account.
                        If sFirm.CompareTo(mstrFirm) <> 0 Then
                            e.Filtered = True
                        End If
                        If APIPlus.Settings.IsBeta Then
                            System.Diagnostics.Trace.WriteLine(String.Format("pgAccounts_CustomFilterRow RowAddress.Length = 2 FilterFirm={0} Firm={1}  mFirm={2} ViewType={3} Filtered={4}", mblnFilterFirm, sFirm, mstrFirm, meAccountViewType.ToString, e.Filtered.ToString), "AccountBoard")
                        End If
                    End If
                    ' The search runs only while the search button is checked and the trimmed text
                    ' is not blank. It matches against the name at index 2 and the number at index
                    ' 3.
                    If Not e.Filtered AndAlso tsbSearch.Checked Then
                        If Trim(txtSearch.Text) <> "" Then
                            Dim sSearch As String = Trim(txtSearch.Text)
                            Dim strName As String = CType(e.ViewRow.RowData, Object())(2).ToString
                            Dim strNumber As String = CType(e.ViewRow.RowData, Object())(3).ToString

                            Dim bNotContain As Boolean = False
                            ' When the case box is unchecked, both the search text and the row
                            ' values are upper-cased. A leading "-" is treated as negation, and
                            ' removed, only in this branch.
                            If Not bcbCase.Checked Then
                                sSearch = sSearch.ToUpper
                                If sSearch.StartsWith("-") Then
                                    bNotContain = True
                                    sSearch = sSearch.Substring(1, sSearch.Length - 1)
                                End If
                                strName = strName.ToUpper
                                strNumber = strNumber.ToUpper
                            End If

                            ' The row starts hidden, and any match below makes it visible again.
                            e.Filtered = True ' default to hide
                            ' With a leading "*", the text after the last "*" must end the name or
                            ' the number; for example, "*12" matches name "X12". Otherwise the
                            ' number alone must start with the first part and end with the last
                            ' part, and middle parts are ignored. So "AB*12" matches number
                            ' "AB0012", and "AB*" matches any number starting with "AB", because
                            ' EndsWith("") is true.
                            If sSearch.IndexOf("*") >= 0 Then
                                Dim sSearchParts() As String = Split(sSearch, "*")
                                If sSearch.StartsWith("*") Then
                                    If strName.EndsWith(sSearchParts(sSearchParts.Length - 1)) OrElse strNumber.EndsWith(sSearchParts(sSearchParts.Length - 1)) Then
                                        e.Filtered = False
                                    End If
                                Else
                                    If strNumber.StartsWith(sSearchParts(0)) AndAlso strNumber.EndsWith(sSearchParts(sSearchParts.Length - 1)) Then
                                        e.Filtered = False
                                    End If
                                End If
                            Else
                                ' Without a "*", a plain substring match on either the name or the
                                ' number makes the row visible.
                                If (strName.IndexOf(sSearch) >= 0) OrElse (strNumber.IndexOf(sSearch) >= 0) Then
                                    e.Filtered = False
                                End If
                            End If
                            ' Negation flips the result after matching. For example, "-TEST" hides
                            ' accounts whose name or number contains "TEST".
                            If bNotContain Then
                                e.Filtered = Not e.Filtered
                            End If

                            If APIPlus.Settings.IsBeta Then
                                System.Diagnostics.Trace.WriteLine(String.Format("pgAccounts_CustomFilterRow RowAddress.Length = 2 SearchText={0} Name={1}  Number={2} ViewType={3} Filtered={4}", txtSearch.Text, strName, strNumber, meAccountViewType.ToString, e.Filtered.ToString), "AccountBoard")
                            End If
                        End If
                    End If

                    If Not e.Filtered AndAlso tsbFavorites.Checked Then
                        ' The favorite flag at index 48 decides visibility only while the
                        ' favorites button is checked.
                        Dim bFavorite As Boolean = CBool(CType(e.ViewRow.RowData, Object())(48))
                        If Not bFavorite Then
                            e.Filtered = True
                        End If
                        If APIPlus.Settings.IsBeta Then
                            System.Diagnostics.Trace.WriteLine(String.Format("pgAccounts_CustomFilterRow RowAddress.Length = 2 Favorite={0} ViewType={1} Filtered={2}", bFavorite, meAccountViewType.ToString, e.Filtered.ToString), "AccountBoard")
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors are traced rather than rethrown, so a bad row does not stop the grid from
                ' filtering the others.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        ''' <summary>
        ''' Account-row columns 42 and 44 hold Date values, and any year of 1900 or earlier is
        ''' displayed as blank. Column 10 of a position row shows the Position object's formatted
        ''' net instead of the raw number.
        ''' </summary>
        Private Sub pgAccounts_CustomFormatCellDisplayText(sender As Object, e As StackedGrid.StackedGridCustomFormatTextEventArgs) Handles pgAccounts.CustomFormatCellDisplayText
            If mblnDisposed Then
                Return
            End If
            If e.ViewRow.RowAddress.Length = 1 Then
                Select Case e.Column.DataIndex
                    Case 42
                        Dim dt As Date = DirectCast(e.Value, Date)
                        If dt.Year <= 1900 Then
                            e.FormattedValue = ""
                        End If
                    Case 44
                        Dim dt As Date = DirectCast(e.Value, Date)
                        If dt.Year <= 1900 Then
                            e.FormattedValue = ""
                        End If
                End Select
            ElseIf e.ViewRow.RowAddress.Length = 2 Then
                Select Case e.Column.DataIndex
                    Case 10
                        ' TryCast leaves the default text in place when index 22 does not hold a
                        ' Position.
                        Dim poPosition = TryCast(CType(e.ViewRow.RowData, Object())(22), Position)
                        If poPosition IsNot Nothing Then
                            e.FormattedValue = poPosition.Display.NetFormatted
                        End If
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Draws the five warning columns as a bar whose length is proportional to the warning
        ''' level. Every other column returns early and is drawn by the grid as usual.
        ''' </summary>
        Private Sub pgAccounts_CustomDrawGridCell(sender As Object, e As StackedGrid.StackedGridCustomDrawGridCellEventArgs) Handles pgAccounts.CustomDrawGridCell
            Try
                If mblnDisposed Then
                    Return
                End If
                'Draw warning with color represent diagram instead of color only
                If e.Column.Name <> AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMargin.ToString AndAlso e.Column.Name <> AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningPL.ToString AndAlso e.Column.Name <> AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningLL.ToString AndAlso e.Column.Name <> AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMinEquity.ToString AndAlso e.Column.Name <> AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningSummary.ToString Then
                    Return
                End If


                Dim sAccountStatus As String
                Dim intWarning As Integer
                ' The summary column reads its value from index 23. The other warning columns read
                ' the cell's own DataIndex, so each bar reflects its own column.
                If e.Column.Name = AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningSummary.ToString Then
                    sAccountStatus = CStr(CType(e.ViewRow.RowData, Object())(23))
                    ' Val reads the leading number from the value. A non-numeric value gives 0,
                    ' and then no bar is drawn.
                    intWarning = CInt(Val(CType(e.ViewRow.RowData, Object())(23)))
                Else
                    sAccountStatus = CStr(CType(e.ViewRow.RowData, Object())(22))
                    intWarning = CInt(Val(CType(e.ViewRow.RowData, Object())(e.Column.DataIndex)))
                End If

                If intWarning > 0 Then
                    ' The warning is treated as a percentage of the cell width and capped at one
                    ' pixel less than the width. For example, with a width of 80, a warning of 50
                    ' gives 40 pixels, and a warning of 150 gives 120, which is clamped to 79.
                    Dim intWarningWidth As Integer = Math.Min(CInt(e.BoundingRect.Width * (intWarning / 100)), e.BoundingRect.Width - 1)

                    ' Each column passes its own threshold to GetWarningBrush: index 24 for
                    ' margin, 25 for PL, 26 for LL, 77 for min equity and 27 for summary.
                    Dim intThreshold As Integer = 0
                    Select Case e.Column.Name
                        Case AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMargin.ToString
                            intThreshold = CInt(CType(e.ViewRow.RowData, Object())(24))
                        Case AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningPL.ToString
                            intThreshold = CInt(CType(e.ViewRow.RowData, Object())(25))
                        Case AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningLL.ToString
                            intThreshold = CInt(CType(e.ViewRow.RowData, Object())(26))
                        Case AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMinEquity.ToString
                            intThreshold = CInt(CType(e.ViewRow.RowData, Object())(77))
                        Case AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningSummary.ToString
                            intThreshold = CInt(CType(e.ViewRow.RowData, Object())(27))
                    End Select

                    If intWarningWidth > 0 Then
                        ' The graphics state is saved and restored in Finally, so the clip set
                        ' below does not carry over to the next cell the grid draws.
                        Dim saveState = e.Graphics.Save()
                        Try
                            Try
                                e.Graphics.SetClip(e.BoundingRect, CombineMode.Intersect)

                                ' Drawing order: background first, then the bar, then a frame
                                ' inset by one pixel, and the contents and border last so the text
                                ' stays on top of the bar. Handled is set only after every drawing
                                ' step has succeeded.
                                e.DrawCellBackground()
                                e.Graphics.FillRectangle(GetWarningBrush(intWarning, intThreshold), e.BoundingRect.X, e.BoundingRect.Y, intWarningWidth, e.BoundingRect.Height)
                                e.Graphics.DrawRectangle(moRiskRegionPen, e.BoundingRect.X + 1, e.BoundingRect.Y + 1, e.BoundingRect.Width - 2, e.BoundingRect.Height - 2)

                                e.DrawCellContents()
                                e.DrawCellBorder()

                                e.Handled = True
                            Catch ex As Exception
                                TraceException(TraceLevel.Error, ex, "", "")
                            End Try
                        Finally
                            e.Graphics.Restore(saveState)
                        End Try

                    End If
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        ''' <summary>
        ''' Sets the text color per cell. Listed numeric account columns and position columns are
        ''' colored by GetPNZColor of their own value. Account columns listed with empty Cases, and
        ''' columns not listed at all, keep the default style.
        ''' </summary>
        Private Sub pgAccounts_CustomCellStyle(sender As Object, e As StackedGrid.StackedGridCustomCellStyleEventArgs) Handles pgAccounts.CustomCellStyle
            If mblnDisposed Then
                Return
            End If
            If e.ViewRow.RowAddress.Length = 1 Then
                Select Case e.Column.DataIndex
                    Case 4, 6, 7, 8, 9, 12, 13, 14,
                            32, 33, 36, 37, 39,
                            49, 50, 51, 52, 53, 54, 55, 56, 57, 58, 59, 60,
                            65, 66, 68, 69, 70, 71, 72, 73, 74, 75
                        Dim dValue As Double = CDbl(CType(e.ViewRow.RowData, Object())(e.Column.DataIndex))
                        e.Style.ForeColor = GetPNZColor(dValue)
                    Case 34
                        ' Column 34 takes its color from the account's PL rather than from the
                        ' cell value, and is black when the account is missing or its balance is
                        ' 0.
                        Dim sAccountID As String = DirectCast(CType(e.ViewRow.RowData, Object())(17), String)
                        Dim oAccount As Account = GlobalCore.Accounts(sAccountID)
                        If Not oAccount Is Nothing AndAlso oAccount.Balance <> 0 Then
                            e.Style.ForeColor = GetPNZColor(oAccount.PL)
                        Else
                            e.Style.ForeColor = Color.Black
                        End If
                    Case 5
                    Case 10
                    Case 11
                    Case 35
                    Case 38
                    Case 40
                    Case 41
                    Case 42
                    Case 43
                    Case 44
                    Case 45
                    Case 46
                    Case 47
                    Case 48
                    Case 61
                    Case 62
                    Case 63
                    Case 64
                    Case 67
                End Select
            ElseIf e.ViewRow.RowAddress.Length = 2 Then
                Select Case e.Column.DataIndex
                    Case 6, 7, 8, 9, 10, 13, 14, 16, 19, 21, 27,
                            32, 33, 34, 36, 37, 38, 39, 40, 41, 42, 43,
                            44, 45, 46, 47, 48, 49, 50
                        Dim dValue As Double = CDbl(CType(e.ViewRow.RowData, Object())(e.Column.DataIndex))
                        e.Style.ForeColor = GetPNZColor(dValue)
                    ' These position columns are colored by the sign of the Position's net. A
                    ' positive net uses the bid display's alternate back color, a negative net
                    ' uses the offer display's, and a flat position keeps the default.
                    Case 17, 51, 52, 53, 54, 55, 56, 57, 58
                        Dim oPosition = DirectCast(CType(e.ViewRow.RowData, Object())(22), Position)
                        If oPosition IsNot Nothing Then
                            If oPosition.Net > 0 Then
                                e.Style.ForeColor = Theme.Instance.Styles.BidDisplay.AlternateBackColor
                            ElseIf oPosition.Net < 0 Then
                                e.Style.ForeColor = Theme.Instance.Styles.OfferDisplay.AlternateBackColor
                            End If
                        End If

                    ' Columns 24 and 30 always use the bid color, and columns 25 and 31 always use
                    ' the offer color, whatever the value.
                    Case 24, 30
                        e.Style.ForeColor = Theme.Instance.Styles.BidDisplay.AlternateBackColor
                    Case 25, 31
                        e.Style.ForeColor = Theme.Instance.Styles.OfferDisplay.AlternateBackColor

                End Select
            End If
        End Sub

        ''' <summary>
        ''' Records the account, market and column under the mouse and updates the selection on
        ''' every row hit. A level 0 hit reads the account from index 17 and clears the market. A
        ''' level 1 hit reads the account from index 3 and the market from index 4.
        ''' </summary>
        Private Sub pgAccounts_MouseAction(sender As Object, e As StackedPerfGrid.MouseActionEventArgs) Handles pgAccounts.MouseAction
            Try

                If e.HitInfo.Hit = StackedGridHitInfo.HitType.Row AndAlso e.HitInfo.ViewRow IsNot Nothing Then
                    If e.HitInfo.Level = 0 Then
                        msMouseAccountID = CType(CType(e.HitInfo.ViewRow.RowData, Object())(17), String)
                        msMouseMarketID = ""
                        msMouseColumn = e.HitInfo.Column.Name
                        UpdateSelectedAccount(msMouseAccountID)
                        ' On mouse-up, whichever button was released, the selected account becomes
                        ' GlobalCore.Account when the RightClickChangeAccount setting is on. A
                        ' right-button release then opens the account context menu.
                        If e.MouseUp Then
                            If GlobalCore.Settings IsNot Nothing AndAlso GlobalCore.Settings.AccountBoardSettings IsNot Nothing AndAlso GlobalCore.Settings.AccountBoardSettings.RightClickChangeAccount Then
                                If moSelectedAccount IsNot Nothing AndAlso moSelectedAccount IsNot GlobalCore.Account Then
                                    GlobalCore.Account = moSelectedAccount
                                End If
                            End If
                            If e.MouseButton = Windows.Forms.MouseButtons.Right Then
                                mnuAcctContext.Show(pgAccounts, e.HitInfo.HitPoint)
                            End If
                        End If
                    ElseIf e.HitInfo.Level = 1 Then
                        msMouseAccountID = CType(CType(e.HitInfo.ViewRow.RowData, Object())(3), String)
                        msMouseMarketID = CType(CType(e.HitInfo.ViewRow.RowData, Object())(4), String)
                        msMouseColumn = e.HitInfo.Column.Name
                        Dim s As String = msMouseMarketID
                        UpdateSelectedAccount(msMouseAccountID)
                        UpdateSelectedContract(s)
                        ' Same mouse-up sequence as for account rows, except that a right-button
                        ' release opens the position context menu.
                        If e.MouseUp Then
                            If GlobalCore.Settings IsNot Nothing AndAlso GlobalCore.Settings.AccountBoardSettings IsNot Nothing AndAlso GlobalCore.Settings.AccountBoardSettings.RightClickChangeAccount Then
                                If moSelectedAccount IsNot Nothing AndAlso moSelectedAccount IsNot GlobalCore.Account Then
                                    GlobalCore.Account = moSelectedAccount
                                End If
                            End If
                            If e.MouseButton = Windows.Forms.MouseButtons.Right Then
                                mnuPosContext.Show(pgAccounts, e.HitInfo.HitPoint)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Sets the row background from two relations. A row whose account is both the global
        ''' account and the selected one gets the highlight color darkened by 30. The global account
        ''' alone gets the plain highlight, and the selected account alone gets the selection color.
        ''' Position rows look up their account through index 3, so they share the account's
        ''' coloring.
        ''' </summary>
        Private Sub pgAccounts_CustomRowStyle(sender As Object, e As StackedGrid.StackedGridCustomRowStyleEventArgs) Handles pgAccounts.CustomRowStyle
            Try
                If GlobalCore IsNot Nothing AndAlso GlobalCore.Accounts IsNot Nothing Then
                    Dim oAccount As Account = Nothing

                    If e.ViewRow.RowAddress.Length = 1 Then
                        oAccount = GlobalCore.Accounts(CStr(CType(e.ViewRow.RowData, Object())(17)))
                    ElseIf e.ViewRow.RowAddress.Length = 2 Then
                        oAccount = GlobalCore.Accounts(CStr(CType(e.ViewRow.RowData, Object())(3)))
                    End If

                    If oAccount IsNot Nothing Then
                        If oAccount Is GlobalCore.Account AndAlso oAccount Is moSelectedAccount Then
                            e.Style.BackColor = DrawingUtil.Darken(Theme.Instance.Styles.GridRowHighlightDisplay.BackColor, 30)
                        ElseIf oAccount Is GlobalCore.Account Then
                            e.Style.BackColor = Theme.Instance.Styles.GridRowHighlightDisplay.BackColor
                        ElseIf oAccount Is moSelectedAccount Then
                            e.Style.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub pgAccounts_MouseUp(sender As Object, e As MouseEventArgs) Handles pgAccounts.MouseUp
            MyBase.OnMouseUp(e)
            ' A left-button release anywhere that is not a row clears the selection.
            Dim oHitInfo As StackedGridHitInfo = pgAccounts.ComputeHitInfo(e.X, e.Y)
            If oHitInfo.Hit <> StackedGridHitInfo.HitType.Row AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
                ClearSelection()
            End If
        End Sub

        ''' <summary>
        ''' A Nothing item turns the firm filter off. Otherwise the filter follows the drop-down's
        ''' checked state and matches on the item's Name. BeginUpdateFilterSort makes the grid run
        ''' CustomFilterRow again for its rows.
        ''' </summary>
        Private Sub ddcbFirms_CheckedChanged(poDropDownItem As DropDownItem) Handles ddcbFirms.CheckedChanged
            If poDropDownItem Is Nothing Then
                mblnFilterFirm = False
                mstrFirm = ""
            Else
                mblnFilterFirm = ddcbFirms.Checked
                mstrFirm = poDropDownItem.Name
            End If
            pgAccounts.BeginUpdateFilterSort()
            pgAccounts.Focus()
        End Sub

        Private Sub tsbFavorites_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbFavorites.CheckedChanged
            ' Favorites are tested inside CustomFilterRow, so toggling the button only needs to
            ' start a new filter pass.
            pgAccounts.BeginUpdateFilterSort()
            pgAccounts.Focus()
        End Sub

        Private Sub tsbProperties_Click(sender As Object, e As EventArgs) Handles tsbProperties.Click
            ' The properties popup opens at the button's screen position, and only when the parent
            ' form is a frmCore.
            Dim frm = TryCast(ParentForm, frmCore)
            If frm IsNot Nothing Then
                frm.DisplayProperties(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, Me)
            End If
        End Sub

        Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
            ' Each text change starts a new filter pass, because the search reads txtSearch
            ' directly.
            pgAccounts.BeginUpdateFilterSort()
        End Sub

        Private Sub bcbCase_CheckedChanged(sender As Object, e As EventArgs) Handles bcbCase.CheckedChanged
            ' The case setting changes how the search text is compared, so the grid is filtered
            ' again.
            pgAccounts.BeginUpdateFilterSort()
        End Sub

        Private Sub tsTools_SizeChanged(sender As Object, e As EventArgs) Handles tsTools.SizeChanged
            ' Stretches every tool-strip item to the strip's height whenever the strip is resized.
            For Each item As ToolStripItem In tsTools.Items
                If item.Height <> tsTools.Height Then
                    item.Height = tsTools.Height
                End If
            Next
        End Sub

        Private Sub tsbSearch_CheckedChanged(sender As Object, e As EventArgs) Handles tsbSearch.CheckedChanged
            ' The search panel is visible only while the search is active, and focus moves to
            ' wherever input is expected. Filtering is rerun because the search applies only while
            ' the button is checked.
            If tsbSearch.Checked Then
                pnlSearch.Visible = True
                txtSearch.Focus()
            Else
                pnlSearch.Visible = False
                pgAccounts.Focus()
            End If
            pgAccounts.BeginUpdateFilterSort()
        End Sub

        Private Sub bbClearSearch_Click(sender As Object, e As EventArgs) Handles bbClearSearch.Click
            ' Clearing the text removes the search condition, the grid is filtered again, and the
            ' box keeps focus for new input.
            txtSearch.Text = ""
            pgAccounts.BeginUpdateFilterSort()
            txtSearch.Focus()
        End Sub

#End Region
    End Class

End Namespace
