' A user control that puts a comparative market chart under a toolbar and a right-click menu. The
' constructor sets the toolbar images and role-based visibility, then fills the two combos.
' Toolbar clicks and combo choices push comparison type, comparison definition and bar interval
' into the chart. The chart's ConfigurationChanged event copies them back into the toolbar, so the
' buttons and combos always reflect the chart. On right-click, the menu items are tagged with the
' active market under the cursor, and the click handlers open new windows for that market's
' contract. Settings are saved and loaded entirely by the chart itself.
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.ComparativeChart
Imports DALLEDEX.T4Chart.MarketData
Imports DALLEDEX.T4Controls.Chart.Markets
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Resources
Imports DALLEDEX.T4Screen2.Settings


Public Class QuoteBoardChart
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings


    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Layout is suspended while tools and combos change, so layout is not recalculated after
        ' each change; ResumeLayout(False) does not force an immediate layout pass.
        Me.SuspendLayout()
        StatusStrip1.Renderer = StandardRenderer.DefaultRenderer()
        InitTools()
        InitChart()
        ' This runs after InitChart; the comparison list is read from
        ' ComparativeChart1.GetAvailableComparisons.
        InitializeCombos()
        Me.ResumeLayout(False)
    End Sub

    Private Sub QuoteBoardChart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub ComparativeChart1_ConfigurationChanged(sender As Object, e As EventArgs) Handles ComparativeChart1.ConfigurationChanged
        ' Only the Current and HistLine types change the buttons; any other type leaves their
        ' checked states as they were.
        If (ComparativeChart1.ComparisonType = ComparisonType.Current) Then
            tsCompareCurrentButton.Checked = True
            tsHistoryCompareButton.Checked = False
        ElseIf ComparativeChart1.ComparisonType = ComparisonType.HistLine Then
            tsCompareCurrentButton.Checked = False
            tsHistoryCompareButton.Checked = True
        End If

        Dim definition As ComparisonDef = ComparativeChart1.Comparison
        Dim item As ComparisonComboItem
        ' Items are matched with the = operator on ComparisonDef, and there is no Exit For, so if
        ' several items match, the last match stays selected.
        For Each item In tsComparisonCombo.Items
            If item.Definition = definition Then
                tsComparisonCombo.SelectedItem = item
            End If
        Next

        Dim bCustom As Boolean = True
        Dim qi As QuickBarComboItem
        For Each qi In tsQuickBarCombo.Items
            If Not (qi.BarInterval Is Nothing) Then
                ' The double negative matches only when Equals returns True; for example, a chart
                ' at 15-minute bars matches the fifth preset and shows that item's text.
                If Not (qi.BarInterval.Equals(ComparativeChart1.BarInterval) = False) Then
                    tsQuickBarCombo.Text = qi.ToString
                    bCustom = False
                    Exit For
                End If
            End If
        Next

        ' No preset matched, including the case where the chart's interval differs from all eight
        ' presets, so the localized "Custom" text is shown instead.
        If bCustom Then
            tsQuickBarCombo.Text = ResourceManager.GetResourceString(Me.GetType, "Custom", ResourceStringFormatType.Standard)
        End If

        ' Bar interval choice is hidden in Current mode; in any other mode it follows the same
        ' role check as InitChart.
        If ComparativeChart1.ComparisonType = ComparisonType.Current Then
            tsQuickBarCombo.Visible = False
        Else
            ' This applies the same InRoleBasicCharting check done in InitChart.
            tsQuickBarCombo.Visible = GlobalCore.Host.UserData.InRoleBasicCharting
        End If
    End Sub

    Private Sub mnuContext_Opening(sender As Object, e As System.EventArgs) Handles mnuContext.Opening
        ' Cursor.Position is in screen coordinates and is converted to chart client coordinates;
        ' apiMarket stays Nothing when no market is there or the market is not an IAPIMarket.
        Dim Mkt As IMarket = ComparativeChart1.GetMarketAtPoint(ComparativeChart1.PointToClient(Cursor.Position))
        Dim apiMarket As IAPIMarket

        If Not Mkt Is Nothing AndAlso TypeOf Mkt Is IAPIMarket Then
            apiMarket = CType(Mkt, IAPIMarket)
        End If

        Try
            ' With no market under the cursor, only the chart properties item is shown.
            If apiMarket Is Nothing Then
                mnuTradeMarket.Visible = False
                mnuChart.Visible = False
                mnuMarketProfile.Visible = False
                mnuMarketHistory.Visible = False
                mnuPropertiesSeparator.Visible = False
                mnuChartProperties.Visible = True
            Else
                mnuTradeMarket.Visible = True
                ' Each item's Tag holds the market's ActiveMarket, which the click handlers below
                ' read back when the item is clicked.
                mnuTradeMarket.Tag = apiMarket.ActiveMarket

                GlobalCore.SetupChartMenuitem(mnuChart)
                mnuChart.Visible = True
                mnuChart.Tag = apiMarket.ActiveMarket

                GlobalCore.SetupMarketProfileMenuitem(mnuMarketProfile, "Market Profile")
                mnuMarketProfile.Visible = True
                mnuMarketProfile.Tag = apiMarket.ActiveMarket

                mnuMarketHistory.Visible = True
                mnuMarketHistory.Tag = apiMarket.ActiveMarket

                mnuPropertiesSeparator.Visible = True
                mnuChartProperties.Visible = True
            End If
        Catch e1 As Exception
            Trace.WriteLine("QuoteBoardChart::mnuContext_Popup Error: " & e1.ToString, "Error")
        End Try

    End Sub

    Private Sub mnuTradeMarket_Click(sender As Object, e As System.EventArgs) Handles mnuTradeMarket.Click
        ' The type check covers both a Nothing tag and a tag of another type; in either case the
        ' click does nothing.
        If Not (TypeOf (mnuTradeMarket.Tag) Is Market) Then
            Exit Sub
        End If

        Try
            Dim Mkt As Market = mnuTradeMarket.Tag
            Dim oContract As Contract
            oContract = Mkt.Contract
            If Not (oContract Is Nothing) Then
                ' A contract window is opened only when the market has a contract; the other
                ' arguments are passed as Nothing or empty strings.
                GlobalCore.NewContractWindow(Nothing, oContract, Mkt.MarketID, "", Nothing, "")
            End If
        Catch e1 As Exception
            Trace.WriteLine("QuoteBoardChart::mnuTradeMarket_Click Error: " & e1.ToString, "Error")
        End Try

    End Sub

    Private Sub mnuChart_Click(sender As Object, e As System.EventArgs) Handles mnuChart.Click
        ' Like the other menu handlers, this reads mnuTradeMarket.Tag, which mnuContext_Opening
        ' sets to the same ActiveMarket as this item's own Tag.
        If Not (TypeOf (mnuTradeMarket.Tag) Is Market) Then
            Exit Sub
        End If

        Try
            Dim Mkt As Market = mnuTradeMarket.Tag
            Dim oContract As Contract
            oContract = Mkt.Contract
            If Not (oContract Is Nothing) Then
                GlobalCore.NewChartWindow(Nothing, oContract, Mkt.MarketID)
            End If
        Catch e1 As Exception
            Trace.WriteLine("QuoteBoardChart::mnuChart_Click Error: " & e1.ToString, "Error")
        End Try

    End Sub

    Private Sub mnuMarketProfile_Click(sender As Object, e As System.EventArgs) Handles mnuMarketProfile.Click
        If Not (TypeOf (mnuTradeMarket.Tag) Is Market) Then
            Exit Sub
        End If

        Try
            Dim Mkt As Market = mnuTradeMarket.Tag
            Dim oContract As Contract
            oContract = Mkt.Contract
            If Not (oContract Is Nothing) Then
                GlobalCore.NewMarketProfileWindow(Nothing, oContract, Mkt.MarketID)
            End If
        Catch e1 As Exception
            Trace.WriteLine("QuoteBoardChart::mnuMarketProfile_Click Error: " & e1.ToString, "Error")
        End Try

    End Sub

    Private Sub mnuMarketHistory_Click(sender As Object, e As System.EventArgs) Handles mnuMarketHistory.Click
        If Not (TypeOf (mnuTradeMarket.Tag) Is Market) Then
            Exit Sub
        End If

        Try
            Dim Mkt As Market = mnuTradeMarket.Tag
            Dim oContract As Contract
            oContract = Mkt.Contract
            If Not (oContract Is Nothing) Then
                GlobalCore.NewMarketHistoryWindow(Nothing, oContract, Mkt.MarketID)
            End If
        Catch e1 As Exception
            Trace.WriteLine("QuoteBoardChart::mnuMarketHistory_Click Error: " & e1.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Persistence is delegated wholly to the chart, which writes into the given node.
    ''' </summary>
    Public Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        ComparativeChart1.SaveChartSettings(poNode)
    End Sub

    Public Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        ComparativeChart1.LoadChartSettings(poNode)
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)

        ' SettingType is tested as a bit flag, so a change that combines Display with other flags
        ' still refreshes the theme.
        If (SettingType And DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Display) _
               = DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Display Then
            ' The current theme name is reapplied with Force, and the control is then repainted.
            ComparativeChart1.SetDisplayTheme(Global.DALLEDEX.APIPlus.Theme.Instance.Config.ThemeName, ThemeUpdateType.Force)
            Refresh()
        End If
    End Sub

    Protected Sub InitTools()
        Try
            tsCompareCurrentButton.ImageResource = PngResource.Img1223
            tsHistoryCompareButton.ImageResource = PngResource.Img1224

            tsComparisonCombo.DropDownStyle = ComboBoxStyle.DropDownList
            tsQuickBarCombo.DropDownStyle = ComboBoxStyle.DropDownList
        Catch e1 As Exception
            Trace.WriteLine("QuoteBoardChart::InitTools Error: " & e1.ToString, "Error")
        End Try
    End Sub

    Private Sub InitChart()
        Try
            ' In design mode the method returns at once, so the role lookup through
            ' GlobalCore.Host and the image setup do not run.
            If Me.DesignMode Then Exit Sub
            tsStatusLabel.Text = String.Empty

            ' With the role, tsCompareCurrentButton keeps its designer visibility. Without the
            ' role, both compare buttons and the bar combo are hidden.
            If GlobalCore.Host.UserData.InRoleBasicCharting Then
                tsHistoryCompareButton.Visible = True
                tsQuickBarCombo.Visible = True
            Else
                tsHistoryCompareButton.Visible = False
                tsCompareCurrentButton.Visible = False
                tsQuickBarCombo.Visible = False
            End If

            ' Every MarketMode value gets an image, so the chart has an image for each mode it may
            ' show.
            For Each modeIsson As MarketMode In [Enum].GetValues(GetType(MarketMode))
                ComparativeChart1.SetMarketModeImage(modeIsson, GetMarketModeImage(modeIsson))
            Next

        Catch e1 As Exception
            TraceException(TraceLevel.Error, e1, "", "")
        End Try
    End Sub

    Private Sub InitializeCombos()
        ' Twenty visible rows are enough for all nine entries added below, so the list shows
        ' without a scrollbar.
        tsQuickBarCombo.MaxDropDownItems = 20

        ' The order of the presets here is the order in the dropdown and the order of the matching
        ' loop in ComparativeChart1_ConfigurationChanged.
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Day, 1, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Week, 1, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Month, 1, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Minute, 30, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Minute, 15, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Minute, 10, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Minute, 5, 0)))
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(New BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0)))

        ' The entry with no interval is ignored by tsQuickBarCombo_SelectedIndexChanged, so
        ' choosing it leaves the chart's interval unchanged.
        tsQuickBarCombo.Items.Add(New QuickBarComboItem(Nothing))

        ' Only the comparison combo is cleared before being refilled; the quick bar entries above
        ' are added to whatever it already holds.
        tsComparisonCombo.Items.Clear()

        For Each d As ComparisonDef In ComparativeChart1.GetAvailableComparisons
            tsComparisonCombo.Items.Add(New ComparisonComboItem(d))
        Next

    End Sub

    Private Sub tsComparisonCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tsComparisonCombo.SelectedIndexChanged
        ' SelectedIndex is -1 when nothing is selected, for example after Items.Clear.
        If tsComparisonCombo.SelectedIndex < 0 Then Exit Sub

        Dim ci As ComparisonComboItem = tsComparisonCombo.SelectedItem
        If ci IsNot Nothing AndAlso Not (ci.Definition Is Nothing) Then
            ' Items with no definition are skipped, so the chart's current comparison stays in
            ' place.
            ComparativeChart1.Comparison = ci.Definition
        End If
    End Sub

    Private Sub tsQuickBarCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tsQuickBarCombo.SelectedIndexChanged
        If tsQuickBarCombo.SelectedIndex < 0 Then Exit Sub

        Dim ci As QuickBarComboItem = tsQuickBarCombo.SelectedItem
        If Not (ci.BarInterval Is Nothing) Then
            ComparativeChart1.BarInterval = ci.BarInterval
        End If
    End Sub

    Private Sub tsCompareCurrentButton_Click(sender As Object, e As EventArgs) Handles tsCompareCurrentButton.Click
        ' Button checked states are not set here; ComparativeChart1_ConfigurationChanged sets them
        ' from the chart's ComparisonType.
        ComparativeChart1.ComparisonType = ComparisonType.Current
    End Sub

    Private Sub tsHistoryCompareButton_Click(sender As Object, e As EventArgs) Handles tsHistoryCompareButton.Click
        ComparativeChart1.ComparisonType = ComparisonType.HistLine
    End Sub

    Private Sub ComparativeChart1_HighlightData(sender As Object, e As HighlightEventArgs) Handles ComparativeChart1.HighlightData
        ' InitChart empties this label, and each highlight from the chart replaces its text.
        tsStatusLabel.Text = e.HighlightText
    End Sub

    Private Sub ComparativeChart1_MouseUp(sender As Object, e As MouseEventArgs) Handles ComparativeChart1.MouseUp
        If e.Button = MouseButtons.Right Then
            ' The menu opens at the click point relative to the chart; mnuContext_Opening then
            ' finds the market from the current cursor position.
            mnuContext.Show(ComparativeChart1, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' This exposes the chart itself as the configuration host, so callers configure
    ''' ComparativeChart1 directly.
    ''' </summary>
    Public ReadOnly Property ConfigHost As IConfigHost
        Get
            Return ComparativeChart1
        End Get
    End Property
End Class
