Imports System.Xml
Imports DALLEDEX.APIPlus.WindowInfoShare

''' <summary>
''' The tab strip over a chart or market profile: the contract's name, one tab per market of the
''' contract (picking one moves the window's ContractPosition to it), the "active market" toggle
''' (follow the chart's active market), the window-share button, the "New window" button and the
''' tools (print, copy, properties, close). The window does the work in the events.
''' </summary>
Public Class ContractTab
    Inherits ctlCoreBase

    ''' <summary>
    ''' Raised through GUIInvoke after the position's market changes, once the tab check marks are
    ''' updated.
    ''' </summary>
    Public Event MarketChanged(ByVal poContractPosition As ContractPosition)
    Public Event Print()
    Public Event CopyToClipboard()
    Public Event Properties()

    ''' <summary>
    ''' Holds every item of the strip. The market tabs are inserted just after lblContract, ahead of
    ''' the other buttons.
    ''' </summary>
    Private ReadOnly tsTabs As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .CanOverflow = True, .Renderer = StandardRenderer.DefaultRenderer}
    Private ReadOnly lblContract As New ToolStripLabel
    Private WithEvents btnActiveMarket As New ToolStripButton With {.CheckOnClick = True, .DisplayStyle = ToolStripItemDisplayStyle.Text}
    Private ReadOnly btnWindowInfo As New ToolStripWindowInfoShareButton
    Private WithEvents wsbNew As New WindowSplitButton2 With {.DisplayStyle = ToolStripItemDisplayStyle.Text, .Alignment = ToolStripItemAlignment.Right}
    Private ReadOnly ddTools As New ToolStripDropDownButton With {.DisplayStyle = ToolStripItemDisplayStyle.Text, .Alignment = ToolStripItemAlignment.Right}
    Private ReadOnly btnProperties As New ToolStripButton With {.DisplayStyle = ToolStripItemDisplayStyle.Text, .Alignment = ToolStripItemAlignment.Right}
    ''' <summary>
    ''' The market tabs currently in the strip, so BuildTabs can remove and dispose them before
    ''' making new ones.
    ''' </summary>
    Private ReadOnly moMarketTabs As New List(Of ToolStripButton)

    ''' <summary>
    ''' WithEvents, so the position's MarketChanged and MarketAdded update the tabs.
    ''' </summary>
    Private WithEvents moContractPosition As ContractPosition
    ''' <summary>
    ''' Nothing hides the Active button (see Init).
    ''' </summary>
    Private moGetActiveMarket As Func(Of Market)
    ''' <summary>
    ''' Kept so that Init can rebuild the menus for the new contract with the same window kinds.
    ''' </summary>
    Private meMenus As T4ClientWindow = T4ClientWindow.Undefined
    Private mblnShowContract As Boolean = True
    Private mblnShowTools As Boolean = True
    Private mblnShowProperties As Boolean = True
    Private mblnShowNewItem As Boolean = True
    Private mblnShowWindowInfo As Boolean = True

    ''' <summary>The most market tabs shown; the others stay reachable through the contract's window.</summary>
    Private Const MaxMarketTabs As Integer = 12

    Public Sub New()
        MyBase.New()
        lblContract.Text = ""
        btnActiveMarket.Text = GetResourceString(GetType(ContractTab), "Active")
        btnActiveMarket.ToolTipText = GetResourceString(GetType(ContractTab), "Follow the chart's active market")
        wsbNew.Text = GetResourceString(GetType(ContractTab), "New")
        ddTools.Text = GetResourceString(GetType(ContractTab), "Tools")
        btnProperties.Text = GetResourceString(GetType(ContractTab), "Properties")
        AddHandler btnProperties.Click, Sub() RaiseEvent Properties()
        tsTabs.Items.AddRange(New ToolStripItem() {lblContract, btnActiveMarket, btnWindowInfo, btnProperties, ddTools, wsbNew})
        Controls.Add(tsTabs)
        ' The control's height follows the strip's preferred height; TabFont reapplies this after
        ' a font change.
        Height = tsTabs.PreferredSize.Height
        ' Run with no window kinds, so the New and Tools buttons hide until they have items.
        ShowWindowMenus(T4ClientWindow.Undefined)
    End Sub

#Region " Appearance "
    Public Property ShowContract As Boolean
        Get
            Return mblnShowContract
        End Get
        Set(value As Boolean)
            mblnShowContract = value
            lblContract.Visible = value
        End Set
    End Property

    Public Property ShowTools As Boolean
        Get
            Return mblnShowTools
        End Get
        Set(value As Boolean)
            mblnShowTools = value
            ' Shown only when allowed and the tools menu has items; ShowWindowMenus applies the
            ' same rule after filling it.
            ddTools.Visible = value AndAlso ddTools.DropDownItems.Count > 0
        End Set
    End Property

    Public Property ShowProperties As Boolean
        Get
            Return mblnShowProperties
        End Get
        Set(value As Boolean)
            mblnShowProperties = value
            btnProperties.Visible = value
        End Set
    End Property

    Public Property ShowNewItem As Boolean
        Get
            Return mblnShowNewItem
        End Get
        Set(value As Boolean)
            mblnShowNewItem = value
            ' Shown only when allowed and the New button has window items, the rule
            ' ShowWindowMenus reapplies.
            wsbNew.Visible = value AndAlso wsbNew.DropDownItems.Count > 0
        End Set
    End Property

    Public Property ShowWindowInfo As Boolean
        Get
            Return mblnShowWindowInfo
        End Get
        Set(value As Boolean)
            mblnShowWindowInfo = value
            btnWindowInfo.Visible = value
        End Set
    End Property

    ''' <summary>The designers set these; the tabs have no market filter, picker or spread editor here.</summary>
    Public Property ShowMarketFilter As Boolean
    Public Property ShowMarketPicker As Boolean
    Public Property ShowSpreadEdit As Boolean

    Public Property TabFont As Font
        Get
            Return tsTabs.Font
        End Get
        Set(value As Font)
            tsTabs.Font = value
            Height = tsTabs.PreferredSize.Height
        End Set
    End Property

    ''' <summary>True when the window follows the chart's active market rather than the picked tab.</summary>
    Public ReadOnly Property IsActiveMarketChecked As Boolean
        Get
            Return btnActiveMarket.Checked
        End Get
    End Property

    Public Sub SetWindowInfoShareConfig(ByVal poConfig As WindowInfoShareConfig)
        btnWindowInfo.SetWindowInfoShareConfig(poConfig)
    End Sub
#End Region

#Region " Menus "
    ''' <summary>
    ''' The window kinds of the flags go to the "New window" button (the default one opens on a
    ''' click); PrintChart, CopyChart, Properties and Exit go to the tools menu, and so do Print and
    ''' Copy to Clipboard for a window that handles them.
    ''' </summary>
    Public Sub ShowWindowMenus(ByVal peMenus As T4ClientWindow, Optional ByVal peDefault As T4ClientWindow = T4ClientWindow.Undefined)
        meMenus = peMenus
        ' The contract is passed as well, or Nothing before Init sets a position.
        wsbNew.ShowWindowMenus(peMenus, If(moContractPosition IsNot Nothing, moContractPosition.Contract, Nothing), Nothing)
        wsbNew.DefaultWindowMenu = peDefault
        wsbNew.Visible = mblnShowNewItem AndAlso wsbNew.DropDownItems.Count > 0

        ddTools.DropDownItems.Clear()
        ' PrintEvent is the hidden delegate behind the Print event, non-Nothing once a handler is
        ' attached. A window handling Print therefore gets the item without the PrintChart flag;
        ' CopyToClipboardEvent works the same way. Only handlers attached before this call count;
        ' Init calls it again.
        If (peMenus And T4ClientWindow.PrintChart) = T4ClientWindow.PrintChart OrElse PrintEvent IsNot Nothing Then AddTool("Print...", Sub() RaiseEvent Print())
        If (peMenus And T4ClientWindow.CopyChart) = T4ClientWindow.CopyChart OrElse CopyToClipboardEvent IsNot Nothing Then AddTool("Copy to Clipboard", Sub() RaiseEvent CopyToClipboard())
        If (peMenus And T4ClientWindow.Properties) = T4ClientWindow.Properties Then AddTool("Properties...", Sub() RaiseEvent Properties())
        If (peMenus And T4ClientWindow.Exit) = T4ClientWindow.Exit Then
            ' Closes the form hosting the strip; nothing happens when the control is not on a
            ' form.
            AddTool("Close", Sub()
                                 Dim loForm As Form = FindForm()
                                 If loForm IsNot Nothing Then loForm.Close()
                             End Sub)
        End If
        ddTools.Visible = mblnShowTools AndAlso ddTools.DropDownItems.Count > 0
    End Sub

    Private Sub AddTool(ByVal psText As String, ByVal poAction As Action)
        Dim loItem As New ToolStripMenuItem(GetResourceString(GetType(ContractTab), psText))
        ' The text given is the key passed to GetResourceString for the item's caption.
        AddHandler loItem.Click, Sub() poAction()
        ddTools.DropDownItems.Add(loItem)
    End Sub

    ''' <summary>Opens the picked window on this contract and the shown market.</summary>
    Private Sub wsbNew_WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
        ' With no position or contract, no window opens.
        If moContractPosition Is Nothing OrElse moContractPosition.Contract Is Nothing Then Exit Sub
        ' The market of the clicked item is used when given, otherwise the position's current
        ' market. The market ID is "" when there is neither.
        Dim loMarket As Market = If(e.Market, moContractPosition.Market)
        Dim lsMarketID As String = If(loMarket IsNot Nothing, loMarket.MarketID, "")
        Select Case e.Window
            ' Contract, chart, market profile and market history windows have their own openers;
            ' any other kind goes through GlobalCore.NewWindow.
            Case T4ClientWindow.Contract : GlobalCore.NewContractWindow(Nothing, moContractPosition.Contract, lsMarketID, "", Nothing, "")
            Case T4ClientWindow.Chart : GlobalCore.NewChartWindow(Nothing, moContractPosition.Contract, lsMarketID)
            Case T4ClientWindow.MarketProfile : GlobalCore.NewMarketProfileWindow(Nothing, moContractPosition.Contract, lsMarketID)
            Case T4ClientWindow.MarketHistory : GlobalCore.NewMarketHistoryWindow(Nothing, moContractPosition.Contract, lsMarketID)
            Case Else : GlobalCore.NewWindow(e.Window, moContractPosition.Contract, lsMarketID, Nothing, Nothing)
        End Select
    End Sub
#End Region

#Region " Markets "
    ''' <summary>Shows the contract of the position and a tab per market; the function gives the chart's active market.</summary>
    Public Sub Init(ByVal poContractPosition As ContractPosition, ByVal poGetActiveMarket As Func(Of Market))
        ' Order matters: the position is stored before BuildTabs reads it. The menus are rebuilt
        ' last, so the New button gets the contract and keeps its previous default window.
        moContractPosition = poContractPosition
        moGetActiveMarket = poGetActiveMarket
        btnActiveMarket.Visible = poGetActiveMarket IsNot Nothing
        Enabled = True
        BuildTabs()
        ShowWindowMenus(meMenus, wsbNew.DefaultWindowMenu)
    End Sub

    Private Sub BuildTabs()
        ' Old tabs are removed and disposed first. A second Init or a MarketAdded rebuild
        ' therefore does not leave duplicate tabs.
        For Each loTab As ToolStripButton In moMarketTabs
            tsTabs.Items.Remove(loTab)
            loTab.Dispose()
        Next
        moMarketTabs.Clear()
        If moContractPosition Is Nothing OrElse moContractPosition.Contract Is Nothing Then Exit Sub

        lblContract.Text = moContractPosition.Contract.Display.Description(True)
        ' Tabs follow the label in the order of Markets. With the label at index 0, three markets
        ' go to indexes 1, 2 and 3.
        Dim liIndex As Integer = tsTabs.Items.IndexOf(lblContract) + 1
        If moContractPosition.Markets IsNot Nothing Then
            For Each loMarket As Market In moContractPosition.Markets
                ' With 15 markets, only the first 12 get tabs.
                If moMarketTabs.Count >= MaxMarketTabs Then Exit For
                Dim loTab As New ToolStripButton(loMarket.Display.Description()) With {.Tag = loMarket, .DisplayStyle = ToolStripItemDisplayStyle.Text}
                AddHandler loTab.Click, AddressOf OnTabClick
                moMarketTabs.Add(loTab)
                tsTabs.Items.Insert(liIndex + moMarketTabs.Count - 1, loTab)
            Next
        End If
        CheckCurrentTab()
    End Sub

    Private Sub CheckCurrentTab()
        Dim loCurrent As Market = If(moContractPosition IsNot Nothing, moContractPosition.Market, Nothing)
        For Each loTab As ToolStripButton In moMarketTabs
            ' Compares references. Only the tab holding the position's current market is checked,
            ' and none is when that market has no tab.
            loTab.Checked = loTab.Tag Is loCurrent
        Next
    End Sub

    Private Sub OnTabClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim loMarket As Market = TryCast(DirectCast(sender, ToolStripButton).Tag, Market)
        If loMarket Is Nothing OrElse moContractPosition Is Nothing Then Exit Sub
        ' Picking a tab leaves the "active market" mode.
        btnActiveMarket.Checked = False
        ' The position changes only when a different market is picked. The tab check marks follow
        ' through moContractPosition_MarketChanged, not here.
        If loMarket IsNot moContractPosition.Market Then moContractPosition.SetMarket(loMarket)
    End Sub

    Private Sub moContractPosition_MarketChanged(ByVal poCenterPrice As Price?) Handles moContractPosition.MarketChanged
        ' The tab update and the MarketChanged event go through GUIInvoke on this control rather
        ' than running in this handler.
        GUIInvoke(Me, New MethodInvoker(AddressOf OnPositionMarketChanged), Nothing, False)
    End Sub

    Private Sub OnPositionMarketChanged()
        CheckCurrentTab()
        RaiseEvent MarketChanged(moContractPosition)
    End Sub

    Private Sub moContractPosition_MarketAdded(ByVal poMarket As Market) Handles moContractPosition.MarketAdded
        ' Any added market rebuilds all the tabs, still capped at MaxMarketTabs.
        GUIInvoke(Me, New MethodInvoker(AddressOf BuildTabs), Nothing, False)
    End Sub

    ''' <summary>Follows the chart's active market while the toggle is on.</summary>
    Private Sub btnActiveMarket_CheckedChanged(sender As Object, e As EventArgs) Handles btnActiveMarket.CheckedChanged
        ' Switching on moves the position once to the chart's current active market, when there is
        ' one and it differs. Switching off changes nothing. LoadSettings setting Checked also
        ' runs this.
        If btnActiveMarket.Checked AndAlso moGetActiveMarket IsNot Nothing AndAlso moContractPosition IsNot Nothing Then
            Dim loMarket As Market = moGetActiveMarket()
            If loMarket IsNot Nothing AndAlso loMarket IsNot moContractPosition.Market Then moContractPosition.SetMarket(loMarket)
        End If
    End Sub
#End Region

    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        If poNode Is Nothing Then Exit Sub
        ' Stored as "True" or "False" in the CTActive attribute; the New button saves its own
        ' settings into the same node.
        SaveAttribute(poNode, "CTActive", btnActiveMarket.Checked.ToString)
        wsbNew.SaveSettings(poNode, pblnMinimum)
    End Sub

    Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
        If poNode Is Nothing Then Exit Sub
        ' A missing attribute reads as "False". Setting Checked raises CheckedChanged, so a loaded
        ' True moves the position to the active market when Init has already run.
        btnActiveMarket.Checked = CBool(GetAttribute(poNode, "CTActive", "False"))
        wsbNew.LoadSettings(poNode)
    End Sub
End Class
