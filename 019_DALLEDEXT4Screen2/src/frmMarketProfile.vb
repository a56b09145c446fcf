' Shows a market profile chart for one contract's market, with a tab control (CT) that provides
' the window menus and market selection. OnLoad reads saved settings into the msLoaded_ fields and
' then creates the ContractPosition, starting it either from the startup contract or from those
' saved identifiers. Its Loaded event is moved onto the UI thread, where the tab control is set
' up, the chart is loaded for the position's market and the caption is built. The chart is
' reloaded when the market changes, when the chart asks for a reload and after each host login.
' SaveSettings writes the same attribute keys that LoadSettings reads back.
Imports System.Drawing.Printing
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Controls
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration


Friend Class frmMarketProfile
    Inherits frmCore


#Region "Accessors"
    ''' <summary>
    ''' Created in OnLoad, and its Loaded handler is attached at that point. LoadChart, SaveSettings
    ''' and CustomTitleBarStyle use it directly, so they assume OnLoad has already run.
    ''' </summary>
    Private WithEvents moContractPosition As ContractPosition
#End Region

#Region "member variables"
    Private mstrGUID As String
    Private mblnFirstSettingsChange As Boolean = True

    ''' <summary>
    ''' Filled by LoadSettings from the saved XML, with "" when an attribute is missing. OnLoad uses
    ''' them only when the startup parameters carry no contract.
    ''' </summary>
    Private msLoaded_MarketID As String
    Private msLoaded_MarketDetail As String
    Private msLoaded_ExchangeID As String
    Private msLoaded_ContractID As String
#End Region

    ''' <summary>
    ''' Builds only the designer components; none of the menu, chart or theme setup in the other
    ''' constructor runs here.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

    End Sub

    Public Sub New(poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.MarketProfile, IcoResource.ChartTime)

        InitializeComponent()
        CombineText = True

        ' These first menus match the basket-contract set and are replaced once the position has
        ' loaded.
        CT.ShowWindowMenus(T4ClientWindow.Chart Or T4ClientWindow.PrintChart Or T4ClientWindow.CopyChart Or T4ClientWindow.Properties Or T4ClientWindow.Exit Or T4ClientWindow.Tools, T4ClientWindow.Contract)
        CT.ShowContract = False
        CT.ShowTools = True

        ' Whenever the chart gathers extra configuration parameters, it copies the contract's
        ' titlebar style onto the chart, but only once the position is ready; the parameter list
        ' itself is left unchanged.
        Chart.GetAdditionalConfigurationParameters(
            Sub(getparams As List(Of ConfigParameter))
                If Me.moContractPosition.IsReady Then
                    Chart.ChartControl.TitlebarStyle = New Global.DALLEDEX.T4Controls.Chart.TitlebarStyle(Me.moContractPosition.Contract.Config.TitlebarStyle)
                End If
            End Sub)

        Chart.ChartControl.RegisterThemeConfigHost(Settings.SharedSettingsHost.Instance, AddressOf APIPlus.Theme.CustomRenderStyleProperty)
    End Sub

    ''' <summary>
    ''' With pblnMinimum set, the contract identifiers are skipped, but chart and tab settings are
    ''' still written. The keys must match the ones LoadSettings reads.
    ''' </summary>
    Public Overrides Sub SaveSettings(poNode As Xml.XmlNode, Optional pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)
        If poNode IsNot Nothing Then
            If pblnMinimum = False Then
                SaveAttribute(poNode, "ExchangeID", moContractPosition.ExchangeID)
                SaveAttribute(poNode, "ContractID", moContractPosition.ContractID)
                SaveAttribute(poNode, "Market", moContractPosition.MarketID)
                SaveAttribute(poNode, "MktDetail", moContractPosition.MarketDetail)
            End If

            Chart.SaveSettings(poNode, False)
            Me.CT.SaveSettings(poNode, False)
        End If
    End Sub

    ''' <summary>
    ''' Errors while reading are traced rather than thrown, and the settings-changed pass below runs
    ''' either way, so display styling is applied even after a failed load.
    ''' </summary>
    Public Overrides Sub LoadSettings(Optional poNode As Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)
        Try
            Me.Chart.LoadSettings(poNode)
            Me.CT.LoadSettings(poNode)

            msLoaded_MarketID = GetAttribute(poNode, "Market", "")
            msLoaded_MarketDetail = GetAttribute(poNode, "MktDetail", "")
            msLoaded_ExchangeID = GetAttribute(poNode, "ExchangeID", "")
            msLoaded_ContractID = GetAttribute(poNode, "ContractID", "")
        Catch ex As Exception
            Trace.WriteLine(String.Format("frmProfile::LoadSettings Error: {0}", ex.ToString), "Error")
        End Try

        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(Settingtype As Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(Settingtype)
        ' Bit test on the flags: any combination that contains Display rebuilds the tab font from
        ' the shared tab display size and style, re-themes the tooltips and repaints.
        If ((Settingtype And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display) Then
            CT.TabFont = New Font(CT.Font.FontFamily, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
            ThemeController.ApplyThemeToTip(ttTips)
            Invalidate()
        End If

    End Sub

#Region "Control Event Handlers"
    Private Sub CT_Properties() Handles CT.Properties
        Dim oPropertyForm As New frmChartProperties(Chart.ChartControl)
        Try
            Dim poPoint As Point = APIPlus.Util.GetPopupDesktopLocation(CT, oPropertyForm)
            T4Grid.Util.PopupHelper.ShowPopup(Me, oPropertyForm, poPoint)
        Catch ex As Exception
            Trace.WriteLine("frmProfile::CT_Properties(), PopHelper exception opening popup: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hosting panel exactly as tall as the tab control whenever the tab control resizes.
    ''' </summary>
    Private Sub CT_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CT.SizeChanged
        If pnlTabs.Height <> CT.Height Then pnlTabs.Height = CT.Height
    End Sub
#End Region

#Region "ContractPosition Functions and Event Handlers"
    ''' <summary>
    ''' Loaded is marshalled through GUIInvoke because the handler below touches controls.
    ''' </summary>
    Private Sub moContractPosition_Loaded() Handles moContractPosition.Loaded
        GUIInvoke(Me, New MethodInvoker(AddressOf ContractPositionLoaded), Nothing, True)
    End Sub

    ''' <summary>
    ''' If the position is complete, the tabs, menus, chart and caption are set up. Otherwise the
    ''' tab control is disabled and the caption marks the contract as unavailable.
    ''' </summary>
    Private Sub ContractPositionLoaded()

        If moContractPosition IsNot Nothing Then
            If moContractPosition.Complete Then
                Me.CT.Init(moContractPosition, Nothing)

                ' Basket contracts get the Chart menu entry, and every other contract type gets
                ' the Contract entry in its place.
                If moContractPosition.Contract.ContractType = ContractType.Basket Then
                    CT.ShowWindowMenus(T4ClientWindow.Chart Or T4ClientWindow.PrintChart Or T4ClientWindow.CopyChart Or T4ClientWindow.Properties Or T4ClientWindow.Exit Or T4ClientWindow.Tools, T4ClientWindow.Contract)
                Else
                    CT.ShowWindowMenus(T4ClientWindow.Contract _
                               Or T4ClientWindow.PrintChart Or T4ClientWindow.CopyChart Or T4ClientWindow.Properties Or T4ClientWindow.Exit Or T4ClientWindow.Tools, T4ClientWindow.Contract)
                End If

                LoadChart()

                UpdateWindowCaption()
            Else
                CT.Enabled = False

                ' The contract's description is used when a contract object exists, with the raw
                ' ContractID as a fallback. This gives captions such as "<description> - Market
                ' Profile - Is Unavailable".
                If moContractPosition.Contract IsNot Nothing Then
                    Me.Text = moContractPosition.Contract.Display.Description(True) & " - " & ResourceManager.GetResourceString(Me.GetType(), "Market Profile")
                Else
                    Me.Text = moContractPosition.ContractID & " - " & ResourceManager.GetResourceString(Me.GetType(), "Market Profile")
                End If
                Me.Text = Me.Text & " - " & ResourceManager.GetResourceString(Me.GetType(), "Is Unavailable")
            End If
        End If

    End Sub

#End Region

#Region "Chart event handlers"

    Private Sub CT_CopyToClipboard() Handles CT.CopyToClipboard
        Chart.ChartControl.CopyImageToClipboard()
    End Sub

    ''' <summary>
    ''' The chart supplies the print document, which is set to landscape with 50-unit margins
    ''' (PrintDocument margins are in hundredths of an inch) before the print dialog opens.
    ''' </summary>
    Private Sub CT_Print() Handles CT.Print
        Dim ocursor As Cursor = Nothing
        Try
            Dim poPD As PrintDocument = New PrintDocument()
            poPD = Chart.ChartControl.GetPrintDocument()

            If poPD IsNot Nothing AndAlso Me IsNot Nothing Then
                With poPD.DefaultPageSettings
                    .Landscape = True
                    .Margins.Top = 50
                    .Margins.Bottom = 50
                    .Margins.Left = 50
                    .Margins.Right = 50
                End With

                Using poDialog As New PrintDialog
                    ' The current cursor is saved before the wait cursor is shown, so the Finally
                    ' block can restore it even if the dialog or printing throws.
                    ocursor = Cursor
                    Cursor = Cursors.WaitCursor
                    poDialog.Document = poPD
                    If (poDialog.ShowDialog(Me) = DialogResult.OK) Then poPD.Print()

                End Using
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            If ocursor IsNot Nothing Then
                Cursor = ocursor
            End If
        End Try
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' A market picked in the tab control refreshes the caption first and then reloads the chart.
    ''' </summary>
    Private Sub CT_MarketChanged(poContractPosition As ContractPosition) Handles CT.MarketChanged
        UpdateWindowCaption()
        LoadChart()
    End Sub

    ''' <summary>
    ''' The caption is left unchanged until the position is ready. An interval description "X"
    ''' becomes " (X)", and an empty one adds nothing. The market's short description is included
    ''' only when the active-market option is not checked.
    ''' </summary>
    Private Sub UpdateWindowCaption()
        If moContractPosition IsNot Nothing Then
            If moContractPosition.IsReady Then

                Try
                    Dim intervalDescription As String = Me.Chart.ChartIntervalDescription
                    If Not String.IsNullOrEmpty(intervalDescription) Then
                        intervalDescription = String.Format(" ({0})", intervalDescription)
                    End If

                    If Not CT.IsActiveMarketChecked Then
                        Me.Text = moContractPosition.Contract.Display.Description(True) & " - " _
                      & moContractPosition.Market.Display.ShortDescription(False) & intervalDescription _
                      & " - " & ResourceManager.GetResourceString(Me.GetType(), "Market Profile")
                    Else
                        Me.Text = moContractPosition.Contract.Display.Description(True) & intervalDescription _
                              & " - " & ResourceManager.GetResourceString(Me.GetType(), "Market Profile")
                    End If

                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' The login event is marshalled onto the UI thread before the chart is reloaded.
    ''' </summary>
    Private Sub OnHostLoginSuccess()
        GUIInvoke(Me, New MethodInvoker(AddressOf LoadChart), Nothing, False)
    End Sub

#End Region

#Region "Chart Methods and Event Handlers"

    ''' <summary>
    ''' A config change can change the interval description, so the caption is rebuilt.
    ''' </summary>
    Private Sub Chart_ChartConfigChanged() Handles Chart.ChartConfigChanged
        UpdateWindowCaption()
    End Sub

    ''' <summary>
    ''' Opens the properties popup focused on the object and category the chart asked for,
    ''' positioned relative to the tab control.
    ''' </summary>
    Private Sub Chart_ConfigurationRequest(e As ConfigurationRequestEventArgs) Handles Chart.ConfigurationRequest
        Dim oPropertyForm As New frmChartProperties(Me.Chart.ChartControl, e.ObjectID, e.Category)

        Try
            Dim poPoint As Point = APIPlus.Util.GetPopupDesktopLocation(CT, oPropertyForm)
            T4Grid.Util.PopupHelper.ShowPopup(Me, oPropertyForm, poPoint)
        Catch ex As Exception
            Trace.WriteLine("frmProfile::Chart_ConfigurationRequest(), PopHelper exception opening popup: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub Chart_ReloadRequest() Handles Chart.ReloadRequest
        LoadChart()
    End Sub

    Private Sub Chart_SetDefaultWindow() Handles Chart.SetDefaultWindow
        GlobalCore.Settings.SavedWindows.AddQuick(Me, "")
    End Sub

    Private Sub Chart_SaveCopy() Handles Chart.SaveCopy
        GlobalCore.Settings.SavedWindows.AddSaved(Me, Me.Text, Me)
    End Sub

    ''' <summary>
    ''' Guards every reload path, so no chart is loaded until the position reports Complete.
    ''' </summary>
    Private Sub LoadChart()
        If moContractPosition.Complete = False Then Exit Sub

        Chart.LoadChart(moContractPosition.Market)
    End Sub

#End Region

    ''' <summary>
    ''' Layout is suspended and the chart and tabs are hidden during setup. Because they are shown
    ''' again after the Try block, the window becomes visible even if setup fails.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        Me.SuspendLayout()
        Chart.Visible = False
        Me.pnlTabs.Visible = False

        Try
            Text = ResourceManager.GetResourceString(Me.GetType(), "Loading", ResourceStringFormatType.Ellipses)
            ' Must run before Init, because the fallback Init call reads the msLoaded_ fields that
            ' this fills.
            LoadSettings(Me.StartupParams.Settings)

            moContractPosition = New ContractPosition

            ' A contract passed at startup takes priority over the identifiers restored from
            ' settings.
            If Me.StartupParams.Contract IsNot Nothing Then
                moContractPosition.Init(Me.StartupParams.Contract, Me.StartupParams.MarketID, True)
            Else
                moContractPosition.Init(msLoaded_ExchangeID, msLoaded_ContractID, msLoaded_MarketID, msLoaded_MarketDetail, "", True, "")
            End If

            ' The same method address is removed in OnClosed, so the host stops calling into a
            ' closed form.
            If GlobalCore IsNot Nothing Then AddHandler GlobalCore.Host.LoginSuccess, AddressOf OnHostLoginSuccess

        Catch ex As Exception
            Trace.WriteLine("frmProfile::Display Error: " & ex.ToString, "Error")
        End Try

        Me.Chart.Visible = True
        Me.pnlTabs.Visible = True
        Me.ResumeLayout(False)

        If GlobalCore IsNot Nothing Then
            GlobalCore.Forms.FormLoaded(Me)
        End If
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
        If GlobalCore IsNot Nothing Then RemoveHandler GlobalCore.Host.LoginSuccess, AddressOf OnHostLoginSuccess
    End Sub

#Region "Process Keydown/Keyup events"
    ''' <summary>
    ''' Keys are forwarded only while the chart lacks focus; a focused chart already receives them
    ''' itself, so forwarding then would handle each key twice.
    ''' </summary>
    Private Sub frmMarketProfile_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If Me.Chart.ChartControl.Focused() = False Then
            Chart.ChartControl.ProcessKeyDown(e)
        End If
    End Sub

    Private Sub frmMarketProfile_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If Me.Chart.ChartControl.Focused() = False Then
            Chart.ChartControl.ProcessKeyUp(e)
        End If
    End Sub
#End Region

#Region "Override Base functions"
    ''' <summary>
    ''' Returns True with the contract's style only when its background, font or border color is
    ''' set. Otherwise Nothing converts to False and the base styling is kept.
    ''' </summary>
    Public Overrides Function CustomTitleBarStyle(ByRef style As StyleTitlebar) As Boolean
        If Me.moContractPosition.IsReady Then
            Dim titlebarStyle = Me.moContractPosition.Contract.Config.TitlebarStyle
            If Not titlebarStyle.BackColor.IsEmpty OrElse Not titlebarStyle.FontColor.IsEmpty OrElse Not titlebarStyle.BorderColor.IsEmpty Then
                style = Me.moContractPosition.Contract.Config.TitlebarStyle
                Return True
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing until OnLoad has created the position.
    ''' </summary>
    Protected Overrides Function GetContract() As Contract
        If moContractPosition IsNot Nothing Then
            Return moContractPosition.Contract
        End If
        Return Nothing
    End Function

    Protected Overrides Function GetAccount() As Account
        If moContractPosition IsNot Nothing Then
            Return moContractPosition.Account
        End If
        Return Nothing
    End Function

#End Region

End Class
