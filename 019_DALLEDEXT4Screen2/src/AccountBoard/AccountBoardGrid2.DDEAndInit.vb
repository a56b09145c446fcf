' Reacts to configuration changes, picks risk-warning colors, copies DDE or RTD links to the
' clipboard, and sets up the account board's grid layouts and tool strip. Every link path checks
' GlobalCore.Settings.RTDSettings.EnableRTDServer and then calls the matching RTD or DDE helper.
' In pgAccounts, band 0 holds the account columns and band 1 holds the position columns. The
' context-menu copy handlers read the msMouseColumn, msMouseAccountID and msMouseMarketID fields.
' The toolbar copy walks the grid rows and uses the two GetDDERowLinks overloads to build
' tab-separated lines that sit under one header line. InitGrid registers one layout per account
' view before calling SetView, and Init runs InitTools, CreateTabs, CreateToolList and then the
' firm list.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Text
Imports T4.Serialization
Imports DALLEDEX.T4Grid.ExcelExport
Imports DALLEDEX.T4Grid.IO
Imports DALLEDEX.T4Grid.ReportBuilder
Imports DALLEDEX.T4Grid.StackedGrid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.PropertyGridEdit
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Properties.Config


Imports DALLEDEX.APIPlus

Namespace AccountBoard
Partial Public Class AccountBoardGrid2
    Inherits ctlCoreBase
    Implements IConfigHost, ISettings

#Region "Members"

#End Region

#Region "Events"

    ''' <summary>
    ''' Applies a configuration change to the grid. When pbGridColumn is set, the layout is
    ''' refreshed and the favorites filter follows the visibility of the favorite column. The font
    ''' override is applied or cleared on every call, and SetView runs again only when the changed
    ''' parameter is SharedLayout. Any exception is traced and not rethrown, so a failure in one
    ''' step skips the steps after it.
    ''' </summary>
    Protected Sub ConfigChanged(e As PostConfigArgs, pbGridColumn As Boolean)
        Try
            If pbGridColumn Then
                pgAccounts.UpdateLayout()
                ' The column is found in band 0 by the enum member's text, so it must match the
                ' name CreateColumns gave the favorite column. If the current layout has no such
                ' column, the favorites handling below is skipped.
                Dim loCol = pgAccounts.SelectedGridLayout.GetColumn(0, (AccountBoardGridDataAdapter.AccountDataIndex.AccountFavorite).ToString)
                If loCol Is Nothing = False Then
                    Call UpdateFavoritesFilter(loCol.Visible)
                    ' Hiding the favorite column also unchecks the favorites button, so the button
                    ' doesn't show a filter that no longer has its column.
                    If loCol.Visible = False AndAlso tsbFavorites.Checked Then
                        tsbFavorites.Checked = False
                    End If
                End If
            End If

            ' With LocalFont on, the board uses its own FontSize; otherwise the grid's size is
            ' cleared so the default applies again.
            If moDisplayConfig.LocalFont Then
                pgAccounts.SetFontSize(moDisplayConfig.FontSize)
            Else
                pgAccounts.ClearFontSize()
            End If

            If e.Parameter.ParamId = "SharedLayout" Then
                SetView()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the brush for a warning percentage. With RiskWarningFade off, it returns one of
    ''' three shared brush fields. With it on, it creates a new brush whose color is blended between
    ''' the good, threshold and bad colors. A threshold of zero or less means there is no middle
    ''' band.
    ''' </summary>
    Private Function GetWarningBrush(piWarning As Integer, piThreshold As Integer) As SolidBrush

        Dim loBrush As SolidBrush
        If GlobalCore.Settings.AccountBoardSettings.RiskWarningFade = False Then
            ' Fixed mode: 100 or more is bad. At or above a positive threshold is the threshold
            ' brush, and everything else is good. For example, threshold 80 and warning 85 gives
            ' the threshold brush.
            If piWarning >= 100 Then
                loBrush = moBadBrush
            ElseIf piWarning >= piThreshold AndAlso piThreshold > 0 Then
                loBrush = moThresholdBrush
            Else
                loBrush = moGoodBrush
            End If
        Else

            ' The warning is clamped to 0..100, so a value of 150 fades exactly like 100 and a
            ' negative value fades like 0.
            Dim liWarningValue As Integer = Math.Max(Math.Min(piWarning, 100), 0)
            Dim liThreshold As Integer = Math.Max(Math.Min(piThreshold, 100), 0)
            Dim ldMagnitude As Double

            Dim loStartColor As Color
            Dim loEndColor As Color

            Dim liColorDirR As Integer
            Dim liColorDirG As Integer
            Dim liColorDirB As Integer

            Dim liRDiff As Integer
            Dim liGDiff As Integer
            Dim liBDiff As Integer

            ' Set the start color, end color, and magnitude
            If piThreshold > 0 Then
                ' Upper segment, from the threshold color to the bad color. The magnitude is how
                ' far the warning sits between the threshold and 100. Threshold 60 and warning 80
                ' gives (80-60)/(100-60) = 0.5. A threshold of 100 or more is pinned to 1.0, which
                ' also avoids dividing by zero.
                If piWarning >= 100 Or piWarning >= piThreshold Then
                    ' Between the threshold and the even past the max is between 0% and 100%
                    ' Threshold changes color between the threshold and max
                    ' Warning changes color between the threshold and 100 percent
                    ldMagnitude = If(piThreshold >= 100, 1.0, (liWarningValue - piThreshold) / (100 - piThreshold))
                    loStartColor = moThresholdColor
                    loEndColor = moBadColor
                Else
                    ' Lower segment, from the good color to the threshold color. Threshold 60 and
                    ' warning 30 gives 0.5. VB's / operator returns a Double here, so the result
                    ' is not truncated.
                    ldMagnitude = liWarningValue / piThreshold
                    loStartColor = moGoodColor
                    loEndColor = moThresholdColor
                End If
            Else
                ' With no threshold, the whole 0..100 range fades straight from good to bad. For
                ' example, a warning of 25 gives 0.25.
                ldMagnitude = liWarningValue / 100
                loStartColor = moGoodColor
                loEndColor = moBadColor
            End If

            ' Each channel is split into an absolute difference and a direction sign, so the
            ' square root below always gets a non-negative number.
            If loEndColor.R >= loStartColor.R Then
                liRDiff = loEndColor.R - loStartColor.R
                liColorDirR = 1
            Else
                liRDiff = loStartColor.R - loEndColor.R
                liColorDirR = -1
            End If

            If loEndColor.G >= loStartColor.G Then
                liGDiff = loEndColor.G - loStartColor.G
                liColorDirG = 1
            Else
                liGDiff = loStartColor.G - loEndColor.G
                liColorDirG = -1
            End If

            If loEndColor.B >= loStartColor.B Then
                liBDiff = loEndColor.B - loStartColor.B
                liColorDirB = 1
            Else
                liBDiff = loStartColor.B - loEndColor.B
                liColorDirB = -1
            End If

            ' (Sqrt(diff) * m) ^ 2 equals diff * m², so the shift grows with the square of the
            ' magnitude: slow near the start color and fast near the end. For example, diff 200
            ' and m 0.5 gives 50, added in the channel's direction. The result is rounded and
            ' clamped to 0..255.
            Dim liFinalColorR As Long = Math.Max(Math.Min(loStartColor.R + CLng((Math.Sqrt(liRDiff) * ldMagnitude) ^ 2) * liColorDirR, 255), 0)
            Dim liFinalColorG As Long = Math.Max(Math.Min(loStartColor.G + CLng((Math.Sqrt(liGDiff) * ldMagnitude) ^ 2) * liColorDirG, 255), 0)
            Dim liFinalColorB As Long = Math.Max(Math.Min(loStartColor.B + CInt((Math.Sqrt(liBDiff) * ldMagnitude) ^ 2) * liColorDirB, 255), 0)
            ' Fade mode returns a newly created brush on each call, unlike fixed mode, which hands
            ' back a shared field.
            loBrush = New SolidBrush(Color.FromArgb(CInt(liFinalColorR), CInt(liFinalColorG), CInt(liFinalColorB)))
        End If

        Return loBrush

    End Function

    ''' <summary>
    ''' Copies the DDE or RTD link to the selected DDE field
    ''' </summary>
    Private Sub mnuCopyDDELink_Click(sender As Object, e As EventArgs) Handles mnuAcctCopyDDERTDLink.Click
        ' Copies the link for the account cell under the mouse, using the column and account ID
        ' held in fields. Nothing is copied when the column is empty, the ID is blank, or the
        ' account lookup returns Nothing.
        Try
            Dim lsLink As String = ""

            If Not String.IsNullOrEmpty(msMouseColumn) Then
                Dim loAcct As Account = Nothing
                If Trim(msMouseAccountID) <> "" Then
                    loAcct = GlobalCore.Accounts(msMouseAccountID)
                End If
                If Not loAcct Is Nothing Then
                    ' The RTD server setting decides whether an RTD or a DDE link is built for the
                    ' same account and column.
                    If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                        RTD.TryGetAccountLink(loAcct, msMouseColumn, lsLink)
                    Else
                        DDE.TryGetAccountLink(loAcct, msMouseColumn, lsLink)
                    End If

                    ' The second argument True asks Windows to keep the data on the clipboard
                    ' after the application exits.
                    Clipboard.SetDataObject(lsLink, True)
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine("AccountBoardGrid::mnuCopyDDELink_Click Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Copies the DDE or RTD link to the selected DDE field
    ''' </summary>
    Private Sub mnuCopyDDELink2_Click(sender As Object, e As EventArgs) Handles mnuPosCopyDDELink.Click
        ' Position version of the cell copy. An account, a market and that account's position in
        ' the market must all resolve, or nothing is copied.
        Try
            Dim lsLink As String = ""

            If Not String.IsNullOrEmpty(msMouseColumn) Then
                Dim loAcct As Account = Nothing
                Dim loMkt As Market = Nothing

                If Trim(msMouseAccountID) <> "" Then
                    loAcct = GlobalCore.Accounts(msMouseAccountID)
                End If

                If Trim(msMouseMarketID) <> "" Then
                    loMkt = GlobalCore.Host.MarketData.Markets(msMouseMarketID)
                End If

                If Not loAcct Is Nothing Then
                    If Not loMkt Is Nothing Then
                        Dim loPos As Position = loAcct.Positions(loMkt)
                        If Not loPos Is Nothing Then
                            If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                                ' Unlike the DDE call, the RTD link also takes the PriceDisplay
                                ' setting.
                                RTD.TryGetPositionLink(loPos, msMouseColumn, GlobalCore.Settings.RTDSettings.PriceDisplay, lsLink)
                            Else
                                DDE.TryGetPositionLink(loPos, msMouseColumn, lsLink)
                            End If

                            Clipboard.SetDataObject(lsLink, True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine("AccountBoardGrid::mnuCopyDDELink2_Click Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Handles copying the DDE or RTD links for the visible rows and columns of the grid
    ''' </summary>
    Private Sub tsbDDERTD_Click(sender As Object, e As EventArgs) Handles tsbDDERTD.Click
        ' Builds one tab-separated block and copies it to the clipboard. The first line holds the
        ' captions of the visible link-capable columns, account columns first and then position
        ' columns. After it comes one line per account row and one per position under each
        ' expanded account row. Tabs let a spreadsheet paste put each link in its own cell.
        Try
            Dim loSB As New StringBuilder
            Dim lsHeaders As String = ""
            For Each loCol In Me.pgAccounts.GetColumns(0)
                ' This filter is the same as the one in both GetDDERowLinks overloads. The header
                ' and the data lines must pick the same columns, or the cells shift out from under
                ' their captions.
                If loCol.Visible AndAlso
                 ((GlobalCore.Settings.RTDSettings.EnableRTDServer = False AndAlso DDE.IsAccountFieldSupported(loCol.Name)) OrElse
                  (GlobalCore.Settings.RTDSettings.EnableRTDServer = True AndAlso RTD.IsAccountFieldSupported(loCol.Name))) Then
                    If lsHeaders <> "" Then
                        lsHeaders &= vbTab & loCol.Caption
                    Else
                        lsHeaders = loCol.Caption
                    End If
                End If
            Next
            For Each loCol In Me.pgAccounts.GetColumns(1)
                If loCol.Visible AndAlso
                 ((GlobalCore.Settings.RTDSettings.EnableRTDServer = False AndAlso DDE.IsPositionFieldSupported(loCol.Name)) OrElse
                  (GlobalCore.Settings.RTDSettings.EnableRTDServer = True AndAlso RTD.IsPositionFieldSupported(loCol.Name))) Then
                    If lsHeaders <> "" Then
                        lsHeaders &= vbTab & loCol.Caption
                    Else
                        lsHeaders = loCol.Caption
                    End If
                End If
            Next
            loSB.AppendLine(lsHeaders)

            Dim loRows As List(Of StackedGridViewRow) = Me.pgAccounts.GetSelectedRows
            ' If no rows are selected, every displayed row is used.
            If loRows.Count = 0 Then
                loRows = Me.pgAccounts.GetDisplayedRows()
            End If
            If Not loRows Is Nothing Then
                For Each poRow In loRows
                    ' Filtered rows are left out even when they come back from the grid.
                    If Not poRow.IsFiltered Then
                        ' Parent RowData is an Object array whose element 1 holds the account ID.
                        ' A row with another shape throws, which aborts the whole copy before the
                        ' clipboard is touched.
                        Dim lsAcctId As String = CStr(CType(poRow.RowData, Object())(1))
                        Dim loAcct As Account = GlobalCore.Accounts(lsAcctId)
                        If Not loAcct Is Nothing Then
                            Dim lsAcctRow As String = GetDDERowLinks(loAcct)
                            loSB.AppendLine(lsAcctRow)
                        End If

                        ' Position lines are written only for expanded accounts, matching what the
                        ' user sees under the row.
                        If poRow.IsExpanded AndAlso Not loAcct Is Nothing Then
                            For Each poChildRow In poRow.ChildRows
                                ' For child rows, element 4 of RowData holds the market ID.
                                Dim lsMarketId As String = CStr(CType(poChildRow.RowData, Object())(4))
                                Dim loMarket As Market = GlobalCore.Host.MarketData.Markets(lsMarketId)
                                If Not loMarket Is Nothing Then
                                    Dim loPosition As Position = Nothing
                                    loPosition = loAcct.Positions(loMarket)
                                    ' Positions without data are skipped, so empty positions add
                                    ' no line.
                                    If Not loPosition Is Nothing AndAlso loPosition.HasData Then
                                        Dim lsPosRow As String = GetDDERowLinks(loPosition)
                                        loSB.AppendLine(lsPosRow)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            Clipboard.SetDataObject(loSB.ToString, True)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds one account line from the band 0 columns, in the same order and with the same filter
    ''' as the header.
    ''' </summary>
    Private Function GetDDERowLinks(poAccount As Account) As String
        Dim lsRow As String = ""
        Dim lbFirst As Boolean = True
        Dim lsLink As String = ""
        For Each loCol In Me.pgAccounts.GetColumns(0)
            ' Resetting the link for each column means a column whose lookup leaves the variable
            ' untouched writes an empty cell instead of repeating the previous link.
            lsLink = ""
            If loCol.Visible AndAlso
             ((GlobalCore.Settings.RTDSettings.EnableRTDServer = False AndAlso DDE.IsAccountFieldSupported(loCol.Name)) OrElse
              (GlobalCore.Settings.RTDSettings.EnableRTDServer = True AndAlso RTD.IsAccountFieldSupported(loCol.Name))) Then
                If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                    RTD.TryGetAccountLink(poAccount, loCol.Name, lsLink)
                Else
                    DDE.TryGetAccountLink(poAccount, loCol.Name, lsLink)
                End If
                If lbFirst Then
                    lsRow = lsLink
                    lbFirst = False
                Else
                    lsRow &= vbTab & lsLink
                End If
            End If
        Next
        Return lsRow
    End Function

    ''' <summary>
    ''' Builds one position line. It first writes a run of empty cells for the account columns and
    ''' then the position links, so the links land under the position captions.
    ''' </summary>
    Private Function GetDDERowLinks(poPosition As Position) As String
        Dim lsRow As String = ""
        Dim lbFirst As Boolean = True
        Dim lsAcctLink As String = ""
        Dim lsPosLink As String = ""

        For Each loCol In Me.pgAccounts.GetColumns(0)
            If loCol.Visible AndAlso
             ((GlobalCore.Settings.RTDSettings.EnableRTDServer = False AndAlso DDE.IsAccountFieldSupported(loCol.Name)) OrElse
              (GlobalCore.Settings.RTDSettings.EnableRTDServer = True AndAlso RTD.IsAccountFieldSupported(loCol.Name))) Then
                ' No link is written here, only separators. Three account columns give two tabs
                ' and clear lbFirst, so the first position link adds a third tab and falls in the
                ' fourth cell.
                If lbFirst Then
                    lbFirst = False
                Else
                    lsRow &= vbTab
                End If
            End If
        Next
        For Each loCol In Me.pgAccounts.GetColumns(1)
            If loCol.Visible AndAlso
             ((GlobalCore.Settings.RTDSettings.EnableRTDServer = False AndAlso DDE.IsPositionFieldSupported(loCol.Name)) OrElse
              (GlobalCore.Settings.RTDSettings.EnableRTDServer = True AndAlso RTD.IsPositionFieldSupported(loCol.Name))) Then
                If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                    RTD.TryGetPositionLink(poPosition, loCol.Name, GlobalCore.Settings.RTDSettings.PriceDisplay, lsPosLink)
                Else
                    DDE.TryGetPositionLink(poPosition, loCol.Name, lsPosLink)
                End If
                If lbFirst Then
                    lsRow &= lsPosLink
                    lbFirst = False
                Else
                    lsRow &= vbTab & lsPosLink
                End If
            End If
        Next
        Return lsRow
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Sets the grid's look and behavior, then registers one column layout for each account view,
    ''' each named after its AccountViewType member. SetView runs only after every layout is
    ''' registered. The best-fit menu controllers are attached last: band 0 to the account context
    ''' menu and band 1 to the position menu.
    ''' </summary>
    Private Sub InitGrid()
        Try
            With pgAccounts
                .ColumnHeaderBorderColor = Color.DarkGray
                .FocusMode = FocusMode.Cell
                .AutoSizeOnFontChange = BestFitType.ColumnsAndRows
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .EditMode = EditMode.Click
                .FocusMode = FocusMode.Cell
                .WrapRowFocus = True
                .SelectionMode = SelectionMode.Row
                .DefaultGridStyles.ColumnHeader.AllMargins = 2
                .UpdateStyle()
            End With

            ' The layout name is the enum text, so each view's layout can be found by that same
            ' name.
            Dim loLayout As New StackedPerfGridLayout(Definitions.AccountViewType.All.ToString)

            CreateColumns(loLayout, Definitions.AccountViewType.All)

            pgAccounts.AddColumnLayout(loLayout)

            Dim loNegPLLayout As New StackedPerfGridLayout(Definitions.AccountViewType.NegPL.ToString)

            CreateColumns(loNegPLLayout, Definitions.AccountViewType.NegPL)

            pgAccounts.AddColumnLayout(loNegPLLayout)

            Dim loNoPLLayout As New StackedPerfGridLayout(Definitions.AccountViewType.NoPL.ToString)

            CreateColumns(loNoPLLayout, Definitions.AccountViewType.NoPL)

            pgAccounts.AddColumnLayout(loNoPLLayout)

            Dim loPosPLLayout As New StackedPerfGridLayout(Definitions.AccountViewType.PosPL.ToString)

            CreateColumns(loPosPLLayout, Definitions.AccountViewType.PosPL)

            pgAccounts.AddColumnLayout(loPosPLLayout)

            Dim loBlockedLayout As New StackedPerfGridLayout(Definitions.AccountViewType.Blocked.ToString)

            Call CreateColumns(loBlockedLayout, Definitions.AccountViewType.Blocked)

            Call pgAccounts.AddColumnLayout(loBlockedLayout)

            Dim loUnrestrictedLayout As New StackedPerfGridLayout(Definitions.AccountViewType.Unrestricted.ToString)

            Call CreateColumns(loUnrestrictedLayout, Definitions.AccountViewType.Unrestricted)

            Call pgAccounts.AddColumnLayout(loUnrestrictedLayout)

            Dim loDisabledLayout As New StackedPerfGridLayout(Definitions.AccountViewType.Disabled.ToString)

            Call CreateColumns(loDisabledLayout, Definitions.AccountViewType.Disabled)

            Call pgAccounts.AddColumnLayout(loDisabledLayout)

            Dim loHasTradedLayout As New StackedPerfGridLayout(Definitions.AccountViewType.HasTraded.ToString)

            Call CreateColumns(loHasTradedLayout, Definitions.AccountViewType.HasTraded)

            Call pgAccounts.AddColumnLayout(loHasTradedLayout)

            Dim loOpenPositionLayout As New StackedPerfGridLayout(Definitions.AccountViewType.OpenPosition.ToString)

            Call CreateColumns(loOpenPositionLayout, Definitions.AccountViewType.OpenPosition)

            Call pgAccounts.AddColumnLayout(loOpenPositionLayout)

            Dim loNoPositionLayout As New StackedPerfGridLayout(Definitions.AccountViewType.NoPosition.ToString)

            Call CreateColumns(loNoPositionLayout, Definitions.AccountViewType.NoPosition)

            Call pgAccounts.AddColumnLayout(loNoPositionLayout)

            Dim loActivePositionLayout As New StackedPerfGridLayout(Definitions.AccountViewType.ActivePosition.ToString)

            Call CreateColumns(loActivePositionLayout, Definitions.AccountViewType.ActivePosition)

            Call pgAccounts.AddColumnLayout(loActivePositionLayout)

            Dim loWarningsAllLayout As New StackedPerfGridLayout(Definitions.AccountViewType.WarningsAll.ToString)

            Call CreateColumns(loWarningsAllLayout, Definitions.AccountViewType.WarningsAll)

            Call pgAccounts.AddColumnLayout(loWarningsAllLayout)

            Dim loWarningsThresholdLayout As New StackedPerfGridLayout(Definitions.AccountViewType.WarningsThreshold.ToString)

            Call CreateColumns(loWarningsThresholdLayout, Definitions.AccountViewType.WarningsThreshold)

            Call pgAccounts.AddColumnLayout(loWarningsThresholdLayout)

            Dim loWarningsMarginLayout As New StackedPerfGridLayout(Definitions.AccountViewType.WarningsMargin.ToString)

            Call CreateColumns(loWarningsMarginLayout, Definitions.AccountViewType.WarningsMargin)

            Call pgAccounts.AddColumnLayout(loWarningsMarginLayout)

            Dim loWarningsPLLayout As New StackedPerfGridLayout(Definitions.AccountViewType.WarningsPL.ToString)

            CreateColumns(loWarningsPLLayout, Definitions.AccountViewType.WarningsPL)

            Call pgAccounts.AddColumnLayout(loWarningsPLLayout)

            Dim loWarningsLLLayout As New StackedPerfGridLayout(Definitions.AccountViewType.WarningsLL.ToString)

            Call CreateColumns(loWarningsLLLayout, Definitions.AccountViewType.WarningsLL)

            Call pgAccounts.AddColumnLayout(loWarningsLLLayout)

            Dim loWarningsEquityLayout As New StackedPerfGridLayout(Definitions.AccountViewType.WarningsEquity.ToString)

            Call CreateColumns(loWarningsEquityLayout, Definitions.AccountViewType.WarningsEquity)

            Call pgAccounts.AddColumnLayout(loWarningsEquityLayout)

            Dim loByProfileLayout As New StackedPerfGridLayout(Definitions.AccountViewType.ByProfile.ToString)

            Call CreateColumns(loByProfileLayout, Definitions.AccountViewType.ByProfile)

            Call pgAccounts.AddColumnLayout(loByProfileLayout)

            Dim loAdvancedLayout As New StackedPerfGridLayout(Definitions.AccountViewType.AdvancedUPL.ToString)

            Call CreateColumns(loAdvancedLayout, Definitions.AccountViewType.AdvancedUPL)

            Call pgAccounts.AddColumnLayout(loAdvancedLayout)

            Dim loSharedLayout As New StackedPerfGridLayout(Definitions.AccountViewType.Shared.ToString)

            Call CreateColumns(loSharedLayout, Definitions.AccountViewType.Shared)

            Call pgAccounts.AddColumnLayout(loSharedLayout)

            Call SetView()

            ' The last argument picks the band each controller's best-fit menu acts on.
            moBestFitController = New MenuControllerBestFitColumns(pgAccounts, mnuAcctContext, 0)
            moBestFitController2 = New MenuControllerBestFitColumns(pgAccounts, mnuPosContext, 1)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Various initialization functions
    ''' </summary>
    Public Sub Init()
        ' Runs the setup steps in order: toolbar, tabs, tool list, then the firm list. The firm
        ' dropdown and its label are shown only when the list holds more than one firm, and the
        ' list is sorted then.
        Try
            InitTools()

            CreateTabs()

            CreateToolList()

            PopulateFirmList(ddcbFirms)

            If ddcbFirms.Count > 1 Then
                ddcbFirms.Sort()
                ddcbFirms.Visible = True
                bldlFirm.Visible = True
            Else
                ddcbFirms.Visible = False
                bldlFirm.Visible = False
            End If

            ' The grid fills the control. The tool strip, firm picker and tabs are brought to the
            ' front afterward so they stay on top of the filled grid in the z-order.
            pgAccounts.Dock = DockStyle.Fill

            tsTools.BringToFront()
            bldlFirm.BringToFront()
            ddcbFirms.BringToFront()
            pnlTabs.BringToFront()

            tsbProperties.ImageResource = PngResource.CreateNewDocument
            tsbDDERTD.ImageResource = PngResource.CopyDocument
            tsbSearch.ImageResource = PngResource.Find
            tsbSearch.DynamicImageMode = DynamicImageMode.GreenArrowUnder
            tsbFavorites.ImageResource = PngResource.Favorites
            tsbFavorites.DynamicImageMode = DynamicImageMode.GreenArrowUnder

            mnuPosContext.Renderer = StandardRenderer.DefaultRenderer
            mnuAcctContext.Renderer = StandardRenderer.DefaultRenderer

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the DDE/RTD button and the localized tooltips, and gives the tool strip and the
    ''' tools drop-down the standard renderer. Any exception is traced.
    ''' </summary>
    Private Sub InitTools()
        Try

            InitDDERTDTools()

            tsTools.ShowItemToolTips = False

            ' Tooltip text is looked up through ResourceManager with this control's type, so each
            ' string is localized.
            tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties")
            tsbProperties.AutoToolTip = True

            tsTools.Renderer = StandardRenderer.DefaultRenderer
            tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer

            tsbSearch.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Search for an account")
            tsbFavorites.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Display favorite accounts")

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the link button's caption and tooltip from the RTD server setting at the time of the
    ''' call.
    ''' </summary>
    Private Sub InitDDERTDTools()

        tsbDDERTD.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
        tsbDDERTD.AutoToolTip = True

        If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
            tsbDDERTD.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy RTD links for this quoteboard")
            tsbDDERTD.Text = ResourceManager.GetResourceString(Me.GetType(), "RTD")
        Else
            tsbDDERTD.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE links for this quoteboard")
            tsbDDERTD.Text = ResourceManager.GetResourceString(Me.GetType(), "DDE")
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the tools drop-down with PDF, copy-to-clipboard and Excel items, all routed to
    ''' ToolClick. Each item's Name is a fixed key kept apart from its localized text. The split
    ''' button's own face defaults to PDF, with Tag "PDF".
    ''' </summary>
    Private Sub CreateToolList()
        Try

            ' Clearing first means the three items are added fresh rather than appended to earlier
            ' ones.
            tssbTools.DropDownItems.Clear()

            ' One 10-point font in the control's font family is shared by all three items.
            Dim lofont = New Font(Me.Font.FontFamily, 10)
            Dim tsbitem As ToolStripBetterMenuItem = Nothing

            tsbitem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "PDF"), PngResource.AcrobatDce9, AddressOf ToolClick)

            tsbitem.Name = "PDF"
            tsbitem.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "PDF")
            tsbitem.AutoToolTip = True
            tsbitem.ImageScaling = ToolStripItemImageScaling.None
            tsbitem.Height = 20
            tsbitem.Font = lofont

            tsbitem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Copy to clipboard"), PngResource.CopyDocument, AddressOf ToolClick)

            tsbitem.Name = "Copy"
            tsbitem.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy to the clipboard")
            tsbitem.AutoToolTip = True
            tsbitem.ImageScaling = ToolStripItemImageScaling.None
            tsbitem.Height = 20
            tsbitem.Font = lofont

            tsbitem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Save to Excel"), PngResource.MicrosoftExcel2010, AddressOf ToolClick)

            tsbitem.Name = "Excel"
            tsbitem.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save an Excel spreadsheet file")
            tsbitem.AutoToolTip = True
            tsbitem.ImageScaling = ToolStripItemImageScaling.None
            tsbitem.Height = 20
            tsbitem.Font = lofont

            ' Add defaults to the quick tool strip
            tssbTools.ImageResource = PngResource.AcrobatDce9
            tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "PDF")
            tsbitem.AutoToolTip = True
            ' The Tag carries the key for the split button's own click, which goes to the same
            ' ToolClick handler as the items.
            tssbTools.Tag = "PDF"
            AddHandler tssbTools.ButtonClick, AddressOf ToolClick

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Orders columns by ConfigCaption, or by Caption when ConfigCaption is blank or whitespace,
    ''' using culture-aware string comparison. The chosen name for column1 must not be Nothing, or
    ''' CompareTo throws.
    ''' </summary>
    Private Function AcctColCompare(column1 As AccountBoardColumn, column2 As AccountBoardColumn) As Integer
        Dim name1 = column1.ConfigCaption
        Dim name2 = column2.ConfigCaption
        If String.IsNullOrWhiteSpace(name1) Then name1 = column1.Caption
        If String.IsNullOrWhiteSpace(name2) Then name2 = column2.Caption
        Return name1.CompareTo(name2)
    End Function

    ''' <summary>
    ''' Sorts the list in place by AcctColCompare and numbers the columns from startingordinal.
    ''' Because startingordinal is ByRef, the caller gets the next free number back. For example,
    ''' starting at 5 with three columns gives ordinals 5, 6 and 7 and leaves 8. The same list
    ''' object that was passed in is returned.
    ''' </summary>
    Private Function SetOrdinals(list As List(Of AccountBoardColumn), ByRef startingordinal As Integer) As List(Of AccountBoardColumn)
        list.Sort(AddressOf AcctColCompare)
        For Each column As AccountBoardColumn In list
            column.ConfigOrdinal = startingordinal
            startingordinal += 1
        Next
        Return list
    End Function

#End Region

End Class
End Namespace
