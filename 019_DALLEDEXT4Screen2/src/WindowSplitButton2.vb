Imports System.Xml

''' <summary>Window kinds offered together by the "New window" buttons.</summary>
Public NotInheritable Class ClientWindows
    ''' <summary>
    ''' The option window kinds as one combined flag value; ShowWindowMenus splits such a
    ''' combination back into one menu item per kind.
    ''' </summary>
    Public Const AllOptionWindows As T4ClientWindow = T4ClientWindow.OptionBoard Or T4ClientWindow.AdvOptionBoard Or T4ClientWindow.OptionHistory Or T4ClientWindow.OptionsSheet Or T4ClientWindow.OptionStrategySolver Or T4ClientWindow.OptionSavedStrategy Or T4ClientWindow.PortfolioAnalyzer Or T4ClientWindow.ModelManagement
    ''' <summary>The window kinds (flags below the menu-only flags of T4ClientWindow).</summary>
    Public Const AllWindows As T4ClientWindow = CType((1L << 36) - 1, T4ClientWindow)

    ''' <summary>
    ''' Private constructor: the class only holds constants and cannot be created.
    ''' </summary>
    Private Sub New()
    End Sub
End Class

''' <summary>
''' The "New window" split button of the grids and windows: its menu lists the window kinds given to
''' ShowWindowMenus (for markets, one sub-item per market of the contract when AllowSubMenus); the
''' button itself opens the last kind picked (DefaultWindowMenu). The owner opens the window in
''' WindowClick.
''' </summary>
Public Class WindowSplitButton2
    Inherits ToolStripBetterSplitButton

    Public Event WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs)

    ''' <summary>
    ''' The kinds last given to ShowWindowMenus, masked to AllWindows; OnButtonClick opens the
    ''' default only while it is among them.
    ''' </summary>
    Private meWindows As T4ClientWindow = T4ClientWindow.Undefined
    Private moContract As Contract
    Private moMarket As Market
    ''' <summary>
    ''' Undefined means no default, so the button opens the menu instead; picking any item replaces
    ''' it.
    ''' </summary>
    Private meDefaultWindowMenu As T4ClientWindow = T4ClientWindow.Undefined
    Private mblnAllowSubMenus As Boolean = True
    ''' <summary>
    ''' Read only while ShowWindowMenus builds the top-level items, so a change shows after the next
    ''' rebuild; market sub-items keep the menu item's default scaling.
    ''' </summary>
    Private meDropDownImageScaling As ToolStripItemImageScaling = ToolStripItemImageScaling.SizeToFit

    ''' <summary>The maximum number of market sub-items under a window kind.</summary>
    Private Const MaxMarketItems As Integer = 24

    Public Property DefaultWindowMenu As T4ClientWindow
        Get
            Return meDefaultWindowMenu
        End Get
        Set(value As T4ClientWindow)
            meDefaultWindowMenu = value
            ' Setting Undefined keeps the previous tool tip text.
            If value <> T4ClientWindow.Undefined Then
                ToolTipText = GetEnumDescription(value.ToString)
            End If
        End Set
    End Property

    Public Property AllowSubMenus As Boolean
        Get
            Return mblnAllowSubMenus
        End Get
        Set(value As Boolean)
            mblnAllowSubMenus = value
        End Set
    End Property

    Public Property DropDownPadding As Padding
        Get
            Return DropDown.Padding
        End Get
        Set(value As Padding)
            DropDown.Padding = value
        End Set
    End Property

    Public Property DropDownImageScaling As ToolStripItemImageScaling
        Get
            Return meDropDownImageScaling
        End Get
        Set(value As ToolStripItemImageScaling)
            meDropDownImageScaling = value
        End Set
    End Property

    ''' <summary>Lists the window kinds of the flags, for the contract (and market) given.</summary>
    Public Sub ShowWindowMenus(ByVal peWindows As T4ClientWindow, Optional ByVal poContract As Contract = Nothing, Optional ByVal poMarket As Market = Nothing)
        ' The mask drops the menu-only flags: AllWindows is 2^36 - 1, so only bits 0 to 35
        ' survive.
        meWindows = peWindows And ClientWindows.AllWindows
        moContract = poContract
        moMarket = poMarket
        DropDownItems.Clear()
        ' A value passes when it is above Undefined, has exactly one bit set and lies within
        ' AllWindows: for 4, 4 And 3 = 0 so it is kept; for 6 (a combination), 6 And 5 = 4 so it
        ' is skipped.
        For Each leWindow As T4ClientWindow In [Enum].GetValues(GetType(T4ClientWindow))
            ' Single window kinds only (not the menu flags nor the combinations).
            If leWindow <= T4ClientWindow.Undefined OrElse (CLng(leWindow) And (CLng(leWindow) - 1)) <> 0 OrElse (leWindow And ClientWindows.AllWindows) <> leWindow Then Continue For
            If (meWindows And leWindow) <> leWindow Then Continue For
            ' Enum.GetValues lists a value once for each name it has, and ToString gives one name
            ' for all of them, so this key check leaves one item per value.
            If DropDownItems.ContainsKey(leWindow.ToString) Then Continue For
            ' Name holds the enum name for the key check above; Tag holds the bare kind, which
            ' OnItemClick pairs with the button's contract and market.
            Dim loItem As New ToolStripMenuItem(GetResourceString(GetType(WindowSplitButton2), GetEnumDescription(leWindow.ToString))) With {
                .Name = leWindow.ToString, .Tag = leWindow, .ImageScaling = meDropDownImageScaling}
            AddHandler loItem.Click, AddressOf OnItemClick
            ' With a market fixed, or with no contract, the kind gets no sub-items and opens
            ' straight from its own item.
            If mblnAllowSubMenus AndAlso moMarket Is Nothing AndAlso moContract IsNot Nothing AndAlso TakesMarket(leWindow) Then
                AddMarketItems(loItem, leWindow)
            End If
            DropDownItems.Add(loItem)
        Next
        ' With no kind left after the filters (e.g. flags of 0) the whole button is disabled.
        CType(Me, ToolStripItem).Enabled = DropDownItems.Count > 0
    End Sub

    Private Shared Function TakesMarket(ByVal peWindow As T4ClientWindow) As Boolean
        Select Case peWindow
            Case T4ClientWindow.Contract, T4ClientWindow.Chart, T4ClientWindow.MarketProfile, T4ClientWindow.MarketHistory
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Lists at most MaxMarketItems markets in the order Markets yields them; an exception stops
    ''' the listing and is traced, keeping the sub-items already added, and if none were added the
    ''' item stays clickable itself.
    ''' </summary>
    Private Sub AddMarketItems(ByVal poItem As ToolStripMenuItem, ByVal peWindow As T4ClientWindow)
        Try
            Dim liCount As Integer = 0
            For Each loMarket As Market In moContract.Markets
                If liCount >= MaxMarketItems Then Exit For
                Dim loSub As New ToolStripMenuItem(loMarket.Display.Description()) With {.Tag = New WindowSplitButtonEventArgs(peWindow, moContract, loMarket)}
                AddHandler loSub.Click, AddressOf OnItemClick
                poItem.DropDownItems.Add(loSub)
                liCount += 1
            Next
        Catch ex As Exception
            Trace.WriteLine("WindowSplitButton2 Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub OnItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim loItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        ' A window kind with market sub-items opens from one of them.
        If loItem.HasDropDownItems Then Exit Sub
        ' Market sub-items carry complete event args in Tag; top-level items carry only the kind
        ' and get the button's contract and market here.
        Dim loArgs As WindowSplitButtonEventArgs = TryCast(loItem.Tag, WindowSplitButtonEventArgs)
        If loArgs Is Nothing Then loArgs = New WindowSplitButtonEventArgs(CType(loItem.Tag, T4ClientWindow), moContract, moMarket)
        ' Remembering the kind makes the next button click open it again, but with the button's
        ' own market, not the market of a sub-item that was picked.
        DefaultWindowMenu = loArgs.Window
        RaiseEvent WindowClick(Me, loArgs)
    End Sub

    ''' <summary>The button opens the default kind, or the menu when there is none.</summary>
    Protected Overrides Sub OnButtonClick(e As EventArgs)
        MyBase.OnButtonClick(e)
        ' E.g. a loaded default of Chart while only QuoteBoard is listed opens the drop-down
        ' instead.
        If meDefaultWindowMenu <> T4ClientWindow.Undefined AndAlso (meWindows And meDefaultWindowMenu) = meDefaultWindowMenu Then
            RaiseEvent WindowClick(Me, New WindowSplitButtonEventArgs(meDefaultWindowMenu, moContract, moMarket))
        Else
            ShowDropDown()
        End If
    End Sub

    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        If poNode Is Nothing Then Exit Sub
        ' Saved as the enum's number, Undefined included.
        SaveAttribute(poNode, "DWM", CLng(meDefaultWindowMenu).ToString)
    End Sub

    Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
        If poNode Is Nothing Then Exit Sub
        Dim llValue As Long
        ' A missing, non-numeric or zero attribute keeps the current default; any other number is
        ' cast as it is, and OnButtonClick still checks it against the listed kinds.
        If Long.TryParse(GetAttribute(poNode, "DWM", ""), llValue) AndAlso llValue <> 0 Then
            DefaultWindowMenu = CType(llValue, T4ClientWindow)
        End If
    End Sub
End Class
