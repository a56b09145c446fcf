' Hosts a market profile chart control with a toolbar of toggle and scale buttons, and keeps each
' market's chart user objects as XML while the user switches markets. LoadSettings and
' SaveSettings exchange a ChartSettings element with the host: chart-wide settings go through
' ChartControl, and each Market child is cached in moConfigs under its market attribute. LoadChart
' saves the outgoing market's user objects into that cache, resets the chart, then restores the
' incoming market's objects. Snapshots need moConfigRoot, which only LoadSettings or SaveSettings
' set. Toolbar clicks push button state into the chart, and SetToolbuttonStates pulls the chart
' state back onto the buttons after loads and configuration changes.
Imports System.Configuration
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports T4.MarketDataPlus

Partial Public Class MarketProfile
    Implements ISettings

    ''' <summary>
    ''' ConfigurationRequest, SetDefaultWindow and SaveCopy re-raise the chart control's events of
    ''' the same names, and ChartConfigChanged follows ChartControl.ConfigurationChanged.
    ''' </summary>
    Public Event ConfigurationRequest(e As T4Chart.ConfigurationRequestEventArgs)
    Public Event PeriodConfigurationRequest()
    Public Event ChartConfigChanged()
    Public Event ReloadRequest()
    Public Event SetDefaultWindow()
    Public Event SaveCopy()

    ''' <summary>
    ''' The ChartSettings element most recently read or written. Its OwnerDocument creates new
    ''' Market nodes, and while it is Nothing SaveMarketSettings does nothing.
    ''' </summary>
    Private moConfigRoot As XmlNode
    ''' <summary>
    ''' Maps a market ID string to the Market XmlNode that holds that market's saved user objects.
    ''' It is never cleared, so entries from earlier loads and market switches stay until
    ''' overwritten.
    ''' </summary>
    Private moConfigs As New Hashtable
    ''' <summary>
    ''' MarketID of the market currently on the chart. When no market is shown it is String.Empty,
    ''' and that value is still used as a cache key.
    ''' </summary>
    Private msChartMarket As String = String.Empty
    Private mbNoButtonEvents As Boolean = False

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ToggleBlocksButton.ImageResource = PngResource.Blocks
        ToggleBlocksButton.DynamicImageMode = DynamicImageMode.ImageViaBackcolor
        ToggleSingleViewButton.ImageResource = PngResource.SingleView
        ToggleSingleViewButton.DynamicImageMode = DynamicImageMode.ImageViaBackcolor

        ScaleInButton.ImageResource = PngResource.PlusBlue
        ScaleInButton.DynamicImageMode = DynamicImageMode.ImageViaBackcolor
        ScaleOutButton.ImageResource = PngResource.MinusBlue
        ScaleOutButton.DynamicImageMode = DynamicImageMode.ImageViaBackcolor

        ' Theme styles are built from this control's font family, so chart text follows the screen
        ' font.
        ChartControl.SetThemeStyles(New ChartThemeStyles(Font.FontFamily.Name))

        ' ResetControls runs after the captions are set, and it lays the buttons out from their
        ' widths at that point.
        InitializeScreenText()
        ResetControls()
    End Sub

    ''' <summary>
    ''' Passes the host's callback straight to the chart control, which supplies the extra
    ''' configuration parameters.
    ''' </summary>
    Public Sub GetAdditionalConfigurationParameters(getparams As Action(Of List(Of T4Grid.Configuration.ConfigParameter)))
        ChartControl.GetAdditionalConfigurationParameters(getparams)
    End Sub

    Protected Overrides Sub OnThemeChanged(sendsender As Object, e As EventArgs)
        MyBase.OnThemeChanged(sendsender, e)

        ' Skipped while the control is being disposed. Failures are traced and not rethrown, so a
        ' theme switch cannot throw out of this handler.
        If Not Disposing Then
            Try
                ThemeController.ApplyThemeToTip(ttTips)

                Invalidate()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Sub

#Region "properties"
    Public ReadOnly Property ChartIntervalDescription As String
        Get

            ' For example, 30 minutes per symbol and non-empty sessions give "30 min, " followed
            ' by the sessions' ToString text.
            Dim lsDescription As String = String.Format("{0} min", ChartControl.MinutesPerSymbol)
            If Not ChartControl.Sessions.IsEmpty Then lsDescription += String.Format(", {0}", ChartControl.Sessions.ToString())

            Return lsDescription
        End Get
    End Property
#End Region

#Region " settings"

    Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        ' The display theme is applied before any settings are read.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)

        ' With no node given, a detached temporary document holding an empty ChartSettings element
        ' is built. Loading then takes the same path, and moConfigRoot still gets an OwnerDocument
        ' for later snapshots.
        If poNode Is Nothing Then
            Dim loDoc As New XmlDocument
            Dim loNewNode As XmlElement = loDoc.CreateElement("Temp")
            loDoc.AppendChild(loNewNode)
            Dim loTNode As XmlElement = loDoc.CreateElement("ChartSettings")
            loNewNode.AppendChild(loTNode)
            poNode = loNewNode
        End If

        'Load the settings
        Try
            Dim loNode As XmlNode = poNode.SelectSingleNode("child::ChartSettings")
            ' If there is no ChartSettings child, any Chart child is removed and replaced by a new
            ' empty ChartSettings element. The removed element's contents are not loaded.
            If loNode Is Nothing Then
                loNode = poNode.SelectSingleNode("child::Chart")

                If loNode IsNot Nothing Then
                    poNode.RemoveChild(loNode)
                End If
                loNode = poNode.OwnerDocument.CreateElement("ChartSettings")
                poNode.AppendChild(loNode)
            End If

            moConfigRoot = loNode

            If loNode IsNot Nothing Then
                ChartControl.LoadChartSettings(loNode)

                ' Registers every Market child that has a market attribute. If two nodes share a
                ' market ID, the later one wins, and nodes without the attribute are ignored.
                For Each marketnode As XmlNode In loNode.SelectNodes("child::Market")
                    If marketnode.Attributes("market") IsNot Nothing Then
                        Dim symbol As String = marketnode.Attributes("market").Value
                        moConfigs(symbol) = marketnode
                    End If
                Next
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        ' Runs even when loading failed, so the buttons always show what the chart actually holds.
        SetToolbuttonStates()
    End Sub

    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Dim loNode As XmlNode = poNode.SelectSingleNode("child::ChartSettings")

        Try
            ' Snapshots the current market first so the cache includes its latest user objects.
            ' The snapshot is created in the previous moConfigRoot's document.
            SaveMarketSettings()

            ' Any existing ChartSettings element is dropped and rebuilt from scratch, so stale
            ' children never survive a save.
            If loNode IsNot Nothing Then poNode.RemoveChild(loNode)

            loNode = poNode.OwnerDocument.CreateElement("ChartSettings")
            poNode.AppendChild(loNode)

            ' Later snapshots are now created in the host's document.
            moConfigRoot = loNode

            ChartControl.SaveChartSettings(loNode, pblnMinimum)

            ' Cached nodes may belong to another document, such as the temporary one or an earlier
            ' host document. XmlDocument.ImportNode with deep=True copies each one into the target
            ' document before it is appended.
            For Each marketnode As XmlNode In moConfigs.Values
                loNode.AppendChild(poNode.OwnerDocument.ImportNode(marketnode, True))
            Next

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        ' SettingType is tested as a bit flag, so a value that combines Display with other flags
        ' still refreshes the theme.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            ChartControl.SetDisplayTheme(Theme.Instance.Config.ThemeName, T4Chart.ThemeUpdateType.Force)

            ChartControl.Refresh()
            Me.Refresh()
        End If
    End Sub

    Private Sub SaveMarketSettings()
        If moConfigRoot Is Nothing Then Exit Sub
        ' A fresh Market element replaces the cache entry instead of editing the old one, so
        ' objects removed from the chart do not linger in the saved XML.
        Dim loMarketNode As XmlElement = moConfigRoot.OwnerDocument.CreateElement("Market")
        loMarketNode.SetAttribute("market", msChartMarket)
        ChartControl.SaveUserObjects(loMarketNode)

        moConfigs(msChartMarket) = loMarketNode
    End Sub

    Private Sub RestoreMarketSettings()
        ' If the market has no cached entry, the chart keeps the state Reset left it in. The
        ' toolbar is re-synced either way.
        If moConfigs.ContainsKey(msChartMarket) = True Then
            Dim loNode As XmlNode = CType(moConfigs(msChartMarket), XmlNode)
            ChartControl.LoadUserObjects(loNode)
        End If
        SetToolbuttonStates()
    End Sub

    Private Sub SetToolbuttonStates()
        ' Mirrors the chart's current display flags onto the toggle buttons, so the buttons never
        ' show the state of a previous market or load.
        ToggleSingleViewButton.Checked = ChartControl.SingleProfileMode
        ToggleSplitButton.Checked = ChartControl.Split
        ToggleVolumeButton.Checked = ChartControl.ShowPriceVolumeBars
        ToggleBlocksButton.Checked = ChartControl.UseBlockLetters
        ToggleIBButton.Checked = ChartControl.ShowIB
        ToggleORButton.Checked = ChartControl.ShowOR
        ToggleVAButton.Checked = ChartControl.ShowVA
        ToggleVAvoButton.Checked = ChartControl.ShowVAvo
        ToggleInfoButton.Checked = ChartControl.ShowInfo

    End Sub

#End Region

#Region "chart events"
    Private Sub ChartControl_ConfigurationChanged(sender As Object, e As EventArgs) Handles ChartControl.ConfigurationChanged
        ' Button states are re-synced before the host is notified, so a handler of
        ' ChartConfigChanged sees matching buttons.
        SetToolbuttonStates()

        RaiseEvent ChartConfigChanged()
    End Sub

    Private Sub ChartControl_ConfigurationRequest(sender As Object, e As T4Chart.ConfigurationRequestEventArgs) Handles ChartControl.ConfigurationRequest
        RaiseEvent ConfigurationRequest(e)
    End Sub

    Private Sub ChartControl_SetDefaultWindow(sender As Object, e As EventArgs) Handles ChartControl.SetDefaultWindow
        RaiseEvent SetDefaultWindow()
    End Sub

    Private Sub ChartControl_SaveCopy(sender As Object, e As EventArgs) Handles ChartControl.SaveCopy
        RaiseEvent SaveCopy()
    End Sub

#End Region

#Region "chart screen"

    Public Sub LoadChart(ByVal poMarket As APIPlus.Market)

        ' The order matters. The outgoing market is saved under the old msChartMarket before the
        ' ID changes, and the chart is reset before the new market's user objects are restored and
        ' the market is attached.
        If poMarket IsNot Nothing Then
            SaveMarketSettings()

            msChartMarket = poMarket.MarketID
            ChartControl.Reset()
            RestoreMarketSettings()

            ChartControl.LoadMarket(New T4Controls.Chart.Markets.SingleMarket(poMarket))
        Else
            ' With no market, the current one is still saved and the chart is cleared. Any entry
            ' cached under the empty key is then restored.
            SaveMarketSettings()

            msChartMarket = String.Empty
            ChartControl.Reset()
            RestoreMarketSettings()
        End If
    End Sub

#Region "toolbar buttons"
    Private Sub ResetControls()
        ' Buttons are placed left to right, each starting at the previous button's Left plus
        ' Width. Because lnSpacing is 0 they touch, except for 4-pixel gaps after the single view
        ' button and before the scale pair. For example, single view at Left 10 with Width 24 puts
        ' Split at 38.
        Dim lnSpacing As Integer = 0

        Me.ToggleSplitButton.Left = ToggleSingleViewButton.Left + ToggleSingleViewButton.Width + lnSpacing + 4
        Me.ToggleVolumeButton.Left = ToggleSplitButton.Left + ToggleSplitButton.Width + lnSpacing
        Me.ToggleBlocksButton.Left = ToggleVolumeButton.Left + ToggleVolumeButton.Width + lnSpacing
        Me.ToggleIBButton.Left = ToggleBlocksButton.Left + ToggleBlocksButton.Width + lnSpacing
        Me.ToggleORButton.Left = ToggleIBButton.Left + ToggleIBButton.Width + lnSpacing
        Me.ToggleVAButton.Left = ToggleORButton.Left + ToggleORButton.Width + lnSpacing
        Me.ToggleVAvoButton.Left = ToggleVAButton.Left + ToggleVAButton.Width + lnSpacing
        Me.ToggleInfoButton.Left = ToggleVAvoButton.Left + ToggleVAvoButton.Width + lnSpacing

        Me.ScaleInButton.Left = ToggleInfoButton.Left + ToggleInfoButton.Width + 4
        Me.ScaleOutButton.Left = ScaleInButton.Left + ScaleInButton.Width + lnSpacing

        ' Image-only buttons take the volume button's height so the toolbar row lines up.
        ToggleSingleViewButton.Height = ToggleVolumeButton.Height
        ToggleBlocksButton.Height = ToggleVolumeButton.Height

        ScaleInButton.Height = ToggleVolumeButton.Height
        ScaleOutButton.Height = ToggleVolumeButton.Height
    End Sub


    ''' <summary>
    ''' Each string is looked up through ResourceManager using this type and the English text as the
    ''' key. The single view, blocks and scale buttons get tooltips only, since they display images.
    ''' </summary>
    Protected Sub InitializeScreenText()
        'ToolTips
        ttTips.SetToolTip(Me.ToggleSingleViewButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle single profile view"))

        ToggleSplitButton.Text = ResourceManager.GetResourceString(Me.GetType(), "Split")
        ttTips.SetToolTip(Me.ToggleSplitButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle profile splitting"))

        ToggleVolumeButton.Text = ResourceManager.GetResourceString(Me.GetType(), "Vol")
        ttTips.SetToolTip(Me.ToggleVolumeButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle volume display"))

        ttTips.SetToolTip(Me.ToggleBlocksButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle block display"))

        ToggleIBButton.Text = ResourceManager.GetResourceString(Me.GetType(), "IB")
        ttTips.SetToolTip(Me.ToggleIBButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle initial balance display"))

        ToggleORButton.Text = ResourceManager.GetResourceString(Me.GetType(), "OR")
        ttTips.SetToolTip(Me.ToggleORButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle opening range display"))

        ToggleVAButton.Text = ResourceManager.GetResourceString(Me.GetType(), "VA")
        ttTips.SetToolTip(Me.ToggleVAButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle value area display"))

        ToggleVAvoButton.Text = ResourceManager.GetResourceString(Me.GetType(), "VAvo")
        ttTips.SetToolTip(Me.ToggleVAvoButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle volume value area display"))

        ToggleInfoButton.Text = ResourceManager.GetResourceString(Me.GetType(), "Info")
        ttTips.SetToolTip(Me.ToggleInfoButton, ResourceManager.GetResourceString(Me.GetType(), "Toggle info boxes"))

        ttTips.SetToolTip(Me.ScaleInButton, ResourceManager.GetResourceString(Me.GetType(), "Scale prices in"))
        ttTips.SetToolTip(Me.ScaleOutButton, ResourceManager.GetResourceString(Me.GetType(), "Scale prices out"))

    End Sub

    ''' <summary>
    ''' Each toggle handler copies its button's Checked state into the matching chart property.
    ''' </summary>
    Private Sub ToggleSingleViewButton_Click(sender As Object, e As EventArgs) Handles ToggleSingleViewButton.Click
        ChartControl.SingleProfileMode = ToggleSingleViewButton.Checked
    End Sub

    Private Sub ToggleSplitButton_Click(sender As Object, e As EventArgs) Handles ToggleSplitButton.Click
        ChartControl.Split = ToggleSplitButton.Checked
    End Sub

    Private Sub ToggleVolumeButton_Click(sender As Object, e As EventArgs) Handles ToggleVolumeButton.Click
        ChartControl.ShowPriceVolumeBars = ToggleVolumeButton.Checked
    End Sub

    Private Sub ToggleBlocksButton_Click(sender As Object, e As EventArgs) Handles ToggleBlocksButton.Click
        ChartControl.UseBlockLetters = ToggleBlocksButton.Checked
    End Sub

    Private Sub ToggleIBButton_Click(sender As Object, e As EventArgs) Handles ToggleIBButton.Click
        ChartControl.ShowIB = ToggleIBButton.Checked
    End Sub

    Private Sub ToggleORButton_Click(sender As Object, e As EventArgs) Handles ToggleORButton.Click
        ChartControl.ShowOR = ToggleORButton.Checked
    End Sub

    Private Sub ToggleVAButton_Click(sender As Object, e As EventArgs) Handles ToggleVAButton.Click
        ChartControl.ShowVA = ToggleVAButton.Checked
    End Sub

    Private Sub ToggleVAvoButton_Click(sender As Object, e As EventArgs) Handles ToggleVAvoButton.Click
        ChartControl.ShowVAvo = ToggleVAvoButton.Checked
    End Sub

    Private Sub ToggleInfoButton_Click(sender As Object, e As EventArgs) Handles ToggleInfoButton.Click
        ChartControl.ShowInfo = ToggleInfoButton.Checked
    End Sub

    ''' <summary>
    ''' The scale buttons call chart actions directly and have no checked state to sync.
    ''' </summary>
    Private Sub ScaleInButton_Click(sender As Object, e As EventArgs) Handles ScaleInButton.Click
        ChartControl.ScalePricesIn()
    End Sub

    Private Sub ScaleOutButton_Click(sender As Object, e As EventArgs) Handles ScaleOutButton.Click
        ChartControl.ScalePricesOut()
    End Sub

#End Region

#End Region

End Class
