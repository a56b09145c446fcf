' Implements a tool strip drop-down button that decides which markets of a set of contracts are
' shown. Markets are filtered by strategy type, plus two extra options, "First2" and
' "Quarterlies", and the button keeps a sorted set of the expiry dates of the markets that pass.
' Init subscribes to each contract's new-market notifications and starts a loader whose callback
' builds the filter items, applies the saved or default checked states and builds the expiry set.
' The items live in moItems, which UpdateItems rebuilds whenever a market arrives; menu entries
' are built from them each time the drop-down opens and cleared when it closes. Clicks change the
' items and the user's recorded choices, LoadSettings and SaveSettings carry those to and from an
' XML MarketFilter element, and Filtered reads the items to decide each market.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.ComponentModel

Imports DALLEDEX.APIPlus

Imports DALLEDEX.T4Grid.Configuration

Public Class ToolStripContractGroupMarketFilterButton
    Inherits ToolStripBetterDropDownButton
    Implements ISettings

#Region " ToolStripMarketFilterButton2 "

    ''' <summary>
    ''' Sub drop-down that holds the strategy items whose type name starts with "Covered"; it hangs
    ''' under the "Covereds" entry built in tsdmDropDown_Opening.
    ''' </summary>
    Private WithEvents moCoveredDropDown As ToolStripDropDownMenu = New ToolStripDropDownMenu
    ''' <summary>
    ''' The user's explicit choices, keyed by item name. They come from LoadSettings and from menu
    ''' clicks and survive UpdateItems rebuilds; the load callback applies them over the defaults.
    ''' </summary>
    Private moUserCheckedItem As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Initial checked state for "ST" strategy items that have no saved user choice when markets
    ''' finish loading.
    ''' </summary>
    Private mblnCheckedByDefault As Boolean = False

    Public Sub New()
        MyBase.New()
        ' Button caption shown on the tool strip.
        Text = "SP"

        ' The button's own font becomes the font for every menu entry built later, unless
        ' DropDownFont replaces it.
        moDropDownFont = Font
        DropDown = tsdmDropDown
        tsdmDropDown.AutoClose = True
        tsdmDropDown.Renderer = StandardRenderer.DefaultBorderlessDropDownRenderer
        moCoveredDropDown.Renderer = StandardRenderer.DefaultBorderlessDropDownRenderer
    End Sub

    Public Property StrategyCheckedByDefault() As Boolean
        Get
            Return mblnCheckedByDefault
        End Get
        Set(ByVal value As Boolean)
            mblnCheckedByDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds moItems from the strategy types found in the loaded contracts, carrying over each
    ''' existing item's Checked state. The optional type is that of a newly arrived market; -1 means
    ''' none. If that type is not yet among the contract types, it is added and every item absent
    ''' from the old dictionary starts checked; otherwise new items start unchecked. For example,
    ''' with old items STCalSpd checked and types {Calendar, Butterfly}, STCalSpd stays checked and
    ''' the new STBFly starts unchecked.
    ''' </summary>
    Private Sub UpdateItems(Optional ByVal eStrategyType As StrategyType = CType(-1, StrategyType))
        Dim lcolItems As New Dictionary(Of String, Item)
        Dim loItem As Item = Nothing

        Dim oConfigContext As New ConfigContext()
        ' Enum descriptions are localised through the resources of the StrategyType type, giving
        ' the menu text of each item.
        oConfigContext.Localize = Function(s As String) ResourceManager.GetResourceString(GetType(StrategyType), s)

        Dim loStrategyTypes As SortedSet(Of StrategyType) = GetTypes()
        Dim blnIncludeMissingStrategyType As Boolean = False
        ' Values -1 and 0 are never added as missing types here, so a plain rebuild or a type-0
        ' market does not flag new items as checked.
        If (eStrategyType <> CType(-1, StrategyType)) AndAlso (eStrategyType <> CType(0, StrategyType)) AndAlso (Not (loStrategyTypes.Contains(eStrategyType))) Then
            loStrategyTypes.Add(eStrategyType)
            blnIncludeMissingStrategyType = True
        End If

        For Each penStrategyType As StrategyType In loStrategyTypes
            'Market filters for T4Insight, Spreader etc
            Dim lblnAddToDropdown As Boolean = True
            ' Cleared only for Undefined, which gets no item at all.
            Dim lblnValidMarketFilter As Boolean = True
            ' Each item name starts with "ST"; the load callback relies on that prefix to tell
            ' strategy items from the First2 and Quarterlies options.
            Dim lstrName As String = ""
            Dim lstrText As String = ConfigUtil.GetEnumValueDescription(penStrategyType, oConfigContext)
            Select Case penStrategyType
                Case StrategyType.Undefined
                    lblnValidMarketFilter = False   'Do not create a filter for special strategy type
                Case StrategyType.Outright
                    lstrName = "STOutrights"
                Case StrategyType.Calendar
                    lstrName = "STCalSpd"
                Case StrategyType.ReverseCalendar
                    lstrName = "STRTCalSpd"
                Case StrategyType.Butterfly
                    lstrName = "STBFly"
                Case StrategyType.IntraCommodity
                    lstrName = "STICSpd"
                Case StrategyType.SyntheticDoubleUpVertical
                    lstrName = "STTRSpd"
                Case StrategyType.DoubleCalendar
                    lstrName = "STDBSpd"
                Case StrategyType.Horizontal
                    lstrName = "STHSpd"
                Case StrategyType.MarketVsPack
                    lstrName = "STMvPSpd"
                Case StrategyType.Pack
                    lstrName = "STPSpd"
                Case StrategyType.PackBundle
                    lstrName = "STPBSpd"
                Case StrategyType.Bundle
                    lstrName = "STBSpd"
                Case StrategyType.BuySellTypeNormal
                    lstrName = "STBStrip"
                Case StrategyType.UnitedStrip
                    lstrName = "STUStrip"
                Case StrategyType.IntraCommodityStrip
                    lstrName = "STICStrip"
                Case Else
                    ' Types without a fixed name get "ST" followed by the enum member name, which
                    ' also keeps them under the "ST" prefix.
                    lstrName = String.Format("ST{0}", penStrategyType.ToString)
            End Select

            If (lblnValidMarketFilter) Then
                If (moItems.TryGetValue(lstrName, loItem)) Then
                    ' An item that already exists keeps its current Checked state across the
                    ' rebuild.
                    lblnAddToDropdown = loItem.Checked
                Else
                    If blnIncludeMissingStrategyType Then
                        lblnAddToDropdown = True
                    Else
                        lblnAddToDropdown = False
                    End If
                End If
                Dim loNewItem As New Item(lstrName, lstrText, penStrategyType, lblnAddToDropdown)
                lcolItems.Add(loNewItem.Name, loNewItem)
            End If
        Next

        Dim lblnShowFirst2 As Boolean = False
        ' The two extra options always exist with type -1, so IsInFilter never matches them, and
        ' they keep their previous Checked state or start unchecked.
        If (moItems.TryGetValue("First2", loItem)) AndAlso (loItem.Checked) Then lblnShowFirst2 = True
        Dim loMarketFirst2 As New Item("First2", ResourceManager.GetResourceString(Me.GetType, "First 2 Months Only"), CType(-1, StrategyType), lblnShowFirst2)
        lcolItems.Add(loMarketFirst2.Name, loMarketFirst2)

        Dim lblnShowQuarterlies As Boolean = False
        If (moItems.TryGetValue("Quarterlies", loItem)) AndAlso (loItem.Checked) Then lblnShowQuarterlies = True
        Dim loMarketQuarterlies As New Item("Quarterlies", ResourceManager.GetResourceString(Me.GetType, "Quarterlies Only"), CType(-1, StrategyType), lblnShowQuarterlies)
        lcolItems.Add(loMarketQuarterlies.Name, loMarketQuarterlies)

        ' The new dictionary replaces the old one before the old one is emptied, so readers of
        ' moItems never see a half-built set.
        Dim loToRemove As Dictionary(Of String, Item) = moItems
        moItems = lcolItems
        loToRemove.Clear()
    End Sub

#End Region

#Region " IDisposable Interface "

    ''' <summary>
    ''' Runs the cleanup once, only when disposing from managed code, and always passes on to the
    ''' base class.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not mbIsDisposed Then
                ' This marks the control and detaches it from its contracts. The loader
                ' callback checks the flag to skip setup after disposal.
                mbIsDisposed = True
                If (Me.moContracts IsNot Nothing) Then
                    For Each oMarketList As Contract In Me.moContracts
                        ' Detaching the handlers stops the contracts' market lists from calling
                        ' back into a disposed control.
                        RemoveHandler oMarketList.Markets.NewMarketDetails, AddressOf OnNewMarketDetails
                    Next
                End If
                tsdmDropDown.Dispose()
                moCoveredDropDown.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' MarketFilterChanged follows every menu click, MarketsLoaded follows the first full build
    ''' after Init, and ExpiriesChanged follows any change to the expiry set.
    ''' </summary>
    Public Event MarketFilterChanged()
    Public Event MarketsLoaded()
    Public Event ExpiriesChanged()

#End Region

#Region " Fields "

    ''' <summary>
    ''' Loader started by Init; its callback sets it back to Nothing after it has run.
    ''' </summary>
    Private moContractListsMarketsLoader As ContractListMarketsLoader

    ''' <summary>
    ''' Contracts whose markets are filtered; GetTypes and BuildExpiryList read their market lists.
    ''' </summary>
    Private moContracts As List(Of Contract)
    Private mbContractPositionRegistered As Boolean = False

    ''' <summary>
    ''' Main drop-down; its entries exist only while it is open and are rebuilt on every Opening.
    ''' </summary>
    Private WithEvents tsdmDropDown As ToolStripDropDownMenu = New ToolStripDropDownMenu
    Private moDropDownFont As Font = Nothing
    ''' <summary>
    ''' Filter items keyed by Name. The dictionary is empty until markets load, so until then
    ''' IsInFilter returns False and Filtered hides every enabled, listed market.
    ''' </summary>
    Private moItems As New Dictionary(Of String, Item)

    Private mbIsDisposed As Boolean = False
    Private mblnInitialized As Boolean = False
    ''' <summary>
    ''' Set by the load callback; GetTypes returns an empty set until it is True.
    ''' </summary>
    Private mblnMarketsLoaded As Boolean = False
    ''' <summary>
    ''' Expiry dates of the markets that pass the filter, kept sorted.
    ''' </summary>
    Private moExpiries As New SortedSet(Of Integer)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Points the filter at a new list of contracts. Handlers on any previous contracts are removed
    ''' first, so a second Init does not leave duplicate or stale subscriptions.
    ''' </summary>
    Public Sub Init(ByVal contracts As List(Of Contract))
        'Clear existing market registration
        If (Me.moContracts IsNot Nothing) Then
            For Each oMarketList As Contract In Me.moContracts
                RemoveHandler oMarketList.Markets.NewMarketDetails, AddressOf OnNewMarketDetails
            Next
        End If

        Me.moContracts = contracts
        Me.moContractListsMarketsLoader = New ContractListMarketsLoader(Sub(contractlist As List(Of Contract))
                                                                            ' === Run Once only. To setup initial filter state, inclusive of all loaded strategies ===
                                                                            If (Not Me.mbIsDisposed) Then
                                                                                Try
                                                                                    ' Must be set before UpdateItems, because GetTypes
                                                                                    ' returns no types until markets are flagged as
                                                                                    ' loaded.
                                                                                    Me.mblnMarketsLoaded = True
                                                                                    '1st level
                                                                                    UpdateItems()

                                                                                    Dim lblnChecked As Boolean = False
                                                                                    ' Overrides the states UpdateItems carried over. A
                                                                                    ' saved user choice wins; otherwise "ST" strategy
                                                                                    ' items take StrategyCheckedByDefault, and First2
                                                                                    ' and Quarterlies start unchecked.
                                                                                    For Each oItem As Item In Me.moItems.Values
                                                                                        lblnChecked = False
                                                                                        If (Me.moUserCheckedItem.TryGetValue(oItem.Name, lblnChecked)) Then
                                                                                            oItem.Checked = lblnChecked
                                                                                        Else
                                                                                            If (oItem.Name.StartsWith("ST")) Then
                                                                                                oItem.Checked = Me.StrategyCheckedByDefault
                                                                                            Else
                                                                                                oItem.Checked = False
                                                                                            End If
                                                                                        End If
                                                                                    Next

                                                                                    ' The expiry set is built only after the checked
                                                                                    ' states are final, since Filtered reads them.
                                                                                    Me.BuildExpiryList()

                                                                                    RaiseEvent MarketsLoaded()
                                                                                Catch ex As Exception
                                                                                    ' A failure is traced and MarketsLoaded is not
                                                                                    ' raised.
                                                                                    Tracing.ErrorTrace(String.Format("ToolStripMarketFilterButton2::Init Error: {0}", ex.ToString))
                                                                                End Try
                                                                            End If

                                                                            Me.moContractListsMarketsLoader = Nothing
                                                                        End Sub)
        ' Every contract is queued on the loader and subscribed before Load starts, so markets
        ' that arrive during the load also reach OnNewMarketDetails.
        For Each oMarketList As Contract In contracts
            Me.moContractListsMarketsLoader.Add(oMarketList)
            AddHandler oMarketList.Markets.NewMarketDetails, AddressOf OnNewMarketDetails
        Next
        Me.moContractListsMarketsLoader.Load()
    End Sub

    ''' <summary>
    ''' Reads the first MarketFilter element at or below the given node and records each attribute
    ''' as a user choice named by the attribute. A value that is not "True" or "False" (any case) is
    ''' stored as False. The choices take effect the next time the load callback runs or an item is
    ''' clicked.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        If poNode IsNot Nothing Then

            Dim moMarketFilter As System.Xml.XmlNode = poNode.SelectSingleNode("descendant-or-self::MarketFilter")

            If moMarketFilter IsNot Nothing Then
                For Each loAttribute As System.Xml.XmlAttribute In moMarketFilter.Attributes
                    Dim lblnValue As Boolean
                    If Not Boolean.TryParse(loAttribute.Value, lblnValue) Then lblnValue = False
                    moUserCheckedItem(loAttribute.Name) = lblnValue
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one attribute per current item, named by the item and holding "True" or "False",
    ''' which LoadSettings parses back. Before markets load, moItems is empty and the element is
    ''' written without attributes.
    ''' </summary>
    Public Overloads Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        If poNode IsNot Nothing Then
            For Each loNode As Xml.XmlNode In poNode.SelectNodes("descendant-or-self::MarketFilter")
                ' Old MarketFilter elements below the node are removed so only the new one
                ' remains; if the node itself is a MarketFilter element it is kept, and the new
                ' element is nested inside it.
                If loNode IsNot poNode Then loNode.ParentNode.RemoveChild(loNode)
            Next

            Dim moMarketFilter As System.Xml.XmlNode = poNode.OwnerDocument.CreateElement("MarketFilter")
            poNode.AppendChild(moMarketFilter)

            For Each loItem As Item In moItems.Values

                SaveAttribute(moMarketFilter, loItem.Name, CStr(loItem.Checked))
            Next
        End If
    End Sub

    'called from UI for Spreader Only
    Private Sub ItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim tsi As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)

        If tsi IsNot Nothing Then
            ' The right-most 32 pixels of an entry are left out, so a click on a submenu arrow
            ' opens the submenu without toggling the entry.
            Dim loRect As New Rectangle(tsi.Bounds.Location, New Size(tsi.Bounds.Width - 32, tsi.Bounds.Height))
            ' The mouse position is converted into the coordinates of the strip that holds the
            ' entry, the same space as its Bounds.
            Dim loPoint As Point = tsi.GetCurrentParent.PointToClient(Control.MousePosition)

            If (loRect.Contains(loPoint)) Then       '32 is width of dropdown arr
                Dim loToolStripMenuItem As ToolStripMenuItem = TryCast(tsdmDropDown.Items("STCOVEREDS"), ToolStripMenuItem)
                tsi.Checked = Not tsi.Checked
                ' The click is also recorded as a user choice, so it survives UpdateItems rebuilds
                ' and a later load callback.
                moUserCheckedItem(tsi.Name) = tsi.Checked

                'Code in this region will only be executed when user clicks on the text 
                '-----------------------------------------------------------------------------
                If tsi.Tag IsNot Nothing Then
                    CType(tsi.Tag, Item).Checked = tsi.Checked
                Else
                    ' The "Covereds" parent carries no Item, so toggling it pushes its new state
                    ' to every covered sub-entry and records each of them as a user choice.
                    If tsi.Name = "STCOVEREDS" Then
                        If (loToolStripMenuItem IsNot Nothing) Then
                            For Each ldropItem As ToolStripMenuItem In loToolStripMenuItem.DropDownItems
                                If ldropItem.Tag Is Nothing Then
                                    ldropItem.Checked = tsi.Checked
                                Else
                                    Dim loItem As Item = CType(ldropItem.Tag, Item)
                                    loItem.Checked = tsi.Checked

                                    ldropItem.Checked = tsi.Checked
                                    moUserCheckedItem(ldropItem.Name) = ldropItem.Checked
                                End If
                            Next
                        End If
                    End If
                End If
                '-----------------------------------------------------------------------------

                'tick the covered parent only when all its drop items are ticked
                If (loToolStripMenuItem IsNot Nothing) Then

                    ' Only sub-entries that carry an Item count. For example, if two covered
                    ' entries are checked and one is not, the parent is unticked.
                    Dim lblnAllChecked As Boolean = True
                    For Each ldropItem As ToolStripMenuItem In loToolStripMenuItem.DropDownItems
                        If (ldropItem.Tag IsNot Nothing) Then
                            If ldropItem.Checked = False Then
                                lblnAllChecked = False
                                Exit For
                            End If

                        End If
                    Next

                    If (lblnAllChecked) Then
                        If (Not loToolStripMenuItem.Checked) Then
                            loToolStripMenuItem.Checked = True
                        End If
                    Else
                        If (loToolStripMenuItem.Checked) Then
                            loToolStripMenuItem.Checked = False
                        End If
                    End If
                End If

            End If
            ' The expiry set is rebuilt even when the click fell on the arrow area and nothing was
            ' toggled.
            BuildExpiryList()
        End If
        RaiseEvent MarketFilterChanged()
    End Sub

    ''' <summary>
    ''' Sets the Checked state of only the first item whose strategy type matches.
    ''' </summary>
    Private Sub ToggleStrategy(ByVal penStrategyType As StrategyType, ByVal pbChecked As Boolean)

        For Each loItem As Item In Me.moItems.Values
            If penStrategyType = loItem.StrategyType Then
                loItem.Checked = pbChecked
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False while there is no First2 item, that is, before markets load.
    ''' </summary>
    Private Function ShowFront2MonthsOnly() As Boolean
        Try
            Dim oItem As Item = Nothing
            If (Me.moItems.TryGetValue("First2", oItem)) Then
                Return oItem.Checked
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return False
    End Function

    Private Function ShowQuarterliesOnly() As Boolean
        Try
            Dim oItem As Item = Nothing
            If (Me.moItems.TryGetValue("Quarterlies", oItem)) Then
                Return oItem.Checked
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' A market whose type is new to the contracts may add a filter item, and UpdateItems then
    ''' starts that item and any other new ones checked. The expiry set is only extended here, never
    ''' reduced; BuildExpiryList does the full recount.
    ''' </summary>
    Private Sub OnNewMarketDetails(ByVal market As Market)
        UpdateItems(market.StrategyType)

        If Not Filtered(market) AndAlso Not moExpiries.Contains(market.ExpiryDate) Then
            moExpiries.Add(market.ExpiryDate)
            RaiseEvent ExpiriesChanged()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the expiry set from every market of every contract under the host's read lock,
    ''' released in Finally even if a market throws. The set and its event change only when the
    ''' contents differ, so an unchanged recount raises nothing.
    ''' </summary>
    Private Sub BuildExpiryList()
        GlobalCore.Host.EnterReadLock("BuildExpiryList::GetExpiries", -1)
        Try
            Dim loSet As New SortedSet(Of Integer)
            For Each oMarketList As Contract In moContracts
                For Each lomarket As Market In oMarketList.Markets
                    If Not Filtered(lomarket) Then
                        loSet.Add(lomarket.ExpiryDate)
                    End If
                Next
            Next
            If Not Me.moExpiries.SetEquals(loSet) Then
                Me.moExpiries = loSet
                RaiseEvent ExpiriesChanged()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally
            GlobalCore.Host.ExitLock("BuildExpiryList::GetExpiries")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the live set, not a copy. OnNewMarketDetails adds to it in place, while
    ''' BuildExpiryList swaps in a new set, so a reference held by a caller can go stale.
    ''' </summary>
    Public Function GetExpiries() As SortedSet(Of Integer)
        Return moExpiries
    End Function

    ''' <summary>
    ''' Returns True when the market should be hidden. A Nothing market is never hidden, and an
    ''' exception is traced and returns whatever was decided before it.
    ''' </summary>
    Public Function Filtered(ByVal market As Market) As Boolean
        'Note: This is called by Grid
        Dim lblnFiltered As Boolean = False
        Try

            Dim lblnShowFirst2Only As Boolean = ShowFront2MonthsOnly()
            Dim lblnShowQuarterliesOnly As Boolean = ShowQuarterliesOnly()

            If market IsNot Nothing Then
                ' Markets delisted up to one day before the host's remote time are hidden. For
                ' example, at noon remote time, a delist date before noon of the previous day
                ' hides the market, and one after it does not.
                Dim delistBase = GlobalCore.Host.RemoteTime.AddDays(-1)
                If Not market.Enabled OrElse (market.DelistDate <= delistBase) Then
                    lblnFiltered = True
                Else
                    lblnFiltered = Not IsInFilter(market.StrategyType)

                    ' "First 2 Months Only" requires the market's own expiry and the expiry of
                    ' every leg's market to be first or second in the contract's market list; a
                    ' single later leg hides the spread.
                    If lblnShowFirst2Only And lblnFiltered = False Then     'continue check
                        If market.Contract.Markets.IsMarketFirstOrSecond(market.ExpiryDate) Then
                            For i As Integer = 0 To market.Legs.Count - 1
                                Dim leg As MarketLeg = market.Legs(i)
                                If market.Contract.Markets.IsMarketFirstOrSecond(leg.Market.ExpiryDate) = False Then
                                    lblnFiltered = True  'but one of the expiry is not part of the first 2
                                    Exit For
                                End If
                            Next
                        Else
                            lblnFiltered = True     'temp set to filter as this front month check fails
                        End If
                    End If

                    If lblnShowQuarterliesOnly And lblnFiltered = False Then     'continue check
                        ' "Quarterlies Only" requires expiry months divisible by 3, that is March,
                        ' June, September or December, for the market and every leg. For example,
                        ' a June spread with a June leg and an August leg is hidden, because 8 Mod
                        ' 3 = 2.
                        If (market.GetExpiryDate.Month Mod 3 = 0) Then

                            For i As Integer = 0 To market.Legs.Count - 1

                                Dim leg As MarketLeg = market.Legs(i)

                                If (leg.Market.GetExpiryDate.Month Mod 3 = 0) Then
                                    'good            
                                Else
                                    lblnFiltered = True  'one of the expiry is not Quarterlies but this market is
                                    Exit For
                                End If
                            Next
                        Else
                            lblnFiltered = True     'this market is not in Quarterlies
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return lblnFiltered
    End Function

    ''' <summary>
    ''' Reports whether the item for the given strategy type is checked. Type None is treated as
    ''' Outright to match GetTypes, and a type with no item is not in the filter.
    ''' </summary>
    Private Function IsInFilter(ByVal penStrategyType As StrategyType) As Boolean

        If penStrategyType = StrategyType.None Then penStrategyType = StrategyType.Outright
        Try
            'strategy level
            For Each oItem As Item In Me.moItems.Values
                If penStrategyType = oItem.StrategyType Then
                    Return oItem.Checked
                End If
            Next
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return False
    End Function

#End Region

#Region "IMarketFilter"
    ''' <summary>
    ''' A font set here is applied to the entries the next time the drop-down opens.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Obsolete("Setting this causes slow OnLayout calls", False)>
    Public Overloads Property DropDownFont() As Font
        Get
            Return Me.moDropDownFont
        End Get
        Set(ByVal value As Font)
            Me.moDropDownFont = value
        End Set
    End Property
#End Region

#Region "Market Filter"
    ''' <summary>
    ''' Entries are cleared on close so that Opening always rebuilds them from the current moItems.
    ''' </summary>
    Private Sub tsdmDropDown_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs) Handles tsdmDropDown.Closed
        Me.tsdmDropDown.Items.Clear()
        moCoveredDropDown.Items.Clear()
    End Sub

    ''' <summary>
    ''' Keeps the covered sub drop-down open while the mouse is over one of its entries, so clicking
    ''' a covered strategy does not collapse the menu.
    ''' </summary>
    Private Sub moCoveredDropDown_Closing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs) Handles moCoveredDropDown.Closing

        '[106255] T4Screen Strategy Filter Keeps Collapsing in Market Buddy Screen 
        'When users want to choose Covered - Off -> Calendar, put this in place to shut it down

        Dim loToolStripDropDown As ToolStripDropDown = TryCast(sender, ToolStripDropDown)

        Dim lblnIsOver = False
        If loToolStripDropDown IsNot Nothing Then
            For Each loItem In loToolStripDropDown.Items
                ' Each entry's bounds are tested in the coordinates of the strip that holds it.
                Dim currentParent As ToolStrip = CType(loItem, ToolStripItem).GetCurrentParent
                Dim loPoint As Point = currentParent.PointToClient(Control.MousePosition)

                If CType(loItem, ToolStripItem).Bounds.Contains(loPoint) Then
                    lblnIsOver = True
                    Exit For
                End If
            Next
        End If

        If lblnIsOver = True Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Keeps the main drop-down open while the mouse is over one of its entries, so several items
    ''' can be toggled in turn. Otherwise both drop-downs are emptied before they close.
    ''' </summary>
    Private Sub tsdmDropDown_Closing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs) Handles tsdmDropDown.Closing
        Try
            Dim lblnIsOver = False
            For Each loItem In Me.tsdmDropDown.Items
                Dim currentParent As ToolStrip = CType(loItem, ToolStripItem).GetCurrentParent
                ' The mouse position is converted into the main drop-down's coordinates, the space
                ' of its entries' Bounds.
                Dim loPoint As Point = Me.tsdmDropDown.PointToClient(Control.MousePosition)

                If CType(loItem, ToolStripItem).Bounds.Contains(loPoint) Then
                    lblnIsOver = True
                    Exit For
                End If
            Next

            If lblnIsOver = True Then
                e.Cancel = True
                Exit Sub
            Else
                Me.tsdmDropDown.Items.Clear()
                moCoveredDropDown.Items.Clear()
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Collects the distinct strategy types of all loaded markets, skipping contracts whose
    ''' exchange ID is "SYN". The set is empty until markets are flagged as loaded or while there
    ''' are no contracts.
    ''' </summary>
    Private Function GetTypes() As SortedSet(Of StrategyType)
        Dim loStrategyTypes As New SortedSet(Of StrategyType)
        If (moContracts IsNot Nothing) AndAlso (mblnMarketsLoaded) Then
            For Each oMarketList As Contract In moContracts
                If (oMarketList.ExchangeID <> "SYN") Then
                    For Each eStrategyType As StrategyType In oMarketList.Markets.StrategyTypes
                        ' An outright market's type is None; its filter item is the Outrights one.
                        If eStrategyType = StrategyType.None Then eStrategyType = StrategyType.Outright

                        If (Not (loStrategyTypes.Contains(eStrategyType))) Then
                            loStrategyTypes.Add(eStrategyType)
                        End If

                    Next
                End If
            Next
        End If
        Return loStrategyTypes
    End Function

    ''' <summary>
    ''' Builds the menu from moItems each time it opens. Items with type -1 or 0 always appear,
    ''' while others appear only if their type is among the currently loaded types. Each entry keeps
    ''' its Item in Tag, which ItemClick updates.
    ''' </summary>
    Private Sub tsdmDropDown_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tsdmDropDown.Opening
        Dim loDicAddedItem As SortedList(Of String, ToolStripItem) = New SortedList(Of String, ToolStripItem)()
        Dim loDicCoveredItem As SortedList(Of String, ToolStripItem) = New SortedList(Of String, ToolStripItem)()
        ' The "Covereds" parent carries no Tag; ItemClick recognises it by the name "STCOVEREDS".
        Dim loCoveredsItem As ToolStripBetterMenuItem = New ToolStripBetterMenuItem(ResourceManager.GetResourceString(Me.GetType, "Covereds"), AddressOf ItemClick, "STCOVEREDS")
        loCoveredsItem.BackColor = Color.FromArgb(249, 248, 247)
        loCoveredsItem.Font = moDropDownFont
        loCoveredsItem.DropDown = moCoveredDropDown

        loDicAddedItem.Add(loCoveredsItem.Text, loCoveredsItem)

        'Check whether particular strategy is loaded.
        Dim loStrategyTypes As SortedSet(Of StrategyType) = GetTypes()

        For Each oItem As Item In moItems.Values
            Dim lblnValidStrategy As Boolean = True
            If (oItem.StrategyType <> CType(-1, StrategyType)) AndAlso (oItem.StrategyType <> CType(0, StrategyType)) AndAlso (Not (loStrategyTypes.Contains(oItem.StrategyType))) Then
                lblnValidStrategy = False
            End If

            If (lblnValidStrategy) Then
                Dim lItem As New ToolStripBetterMenuItem(oItem.Text, AddressOf ItemClick, oItem.Name)
                lItem.Tag = oItem
                lItem.Checked = oItem.Checked

                lItem.BackColor = Color.FromArgb(249, 248, 247)
                lItem.Font = moDropDownFont
                lItem.TextAlign = ContentAlignment.MiddleLeft

                'In the order of outright, synthetic, first2, Quaterlies and the strategy group
                If oItem.Name = "STOutrights" Then
                    ' Fixed keys "_1" to "_4" place these entries, and the separator after
                    ' Quarterlies, in a set order within the sorted list; other entries are keyed,
                    ' and so sorted, by their display text.
                    loDicAddedItem.Add("_1", lItem)
                ElseIf oItem.Name = "STSynthetic" Then
                    loDicAddedItem.Add("_1", lItem)
                ElseIf oItem.Name = "First2" Then
                    loDicAddedItem.Add("_2", lItem)
                ElseIf oItem.Name = "Quarterlies" Then
                    loDicAddedItem.Add("_3", lItem)
                    Dim loSeparator As ToolStripSeparator = New ToolStripSeparator()

                    loDicAddedItem.Add("_4", loSeparator)

                Else
                    'sort items by Name (ST) and we want covereds to be sorted last.

                    If (oItem.StrategyType.ToString.StartsWith("Covered")) Then
                        loDicCoveredItem.Add(lItem.Text, lItem)
                    Else
                        loDicAddedItem.Add(lItem.Text, lItem)
                    End If

                End If
            End If


        Next

        'Add covered strategy to a sub-drop down
        For Each lloItem As ToolStripItem In loDicCoveredItem.Values
            moCoveredDropDown.Items.Add(lloItem)
        Next

        ' The "Covereds" parent is shown only when at least one covered strategy is present.
        Dim lblnHide As Boolean = (moCoveredDropDown.Items.Count > 0)
        loCoveredsItem.Visible = lblnHide


        'for the covered top drop down, tick it if all drop item are tick
        Dim lblnAllCoveredsTick As Boolean = True
        For Each ldropItem As ToolStripBetterMenuItem In moCoveredDropDown.Items
            If (Not ldropItem.Checked) Then
                lblnAllCoveredsTick = False
            End If
        Next
        ' The parent is ticked when every covered entry is ticked; it is never unticked here
        ' because each opening builds a new, unticked parent.
        If (lblnAllCoveredsTick) Then
            loCoveredsItem.Checked = True
        End If


        For Each lloItem As ToolStripItem In loDicAddedItem.Values
            tsdmDropDown.Items.Add(lloItem)
        Next

        e.Cancel = False
    End Sub

#End Region

#Region "Classes"
    ''' <summary>
    ''' One filter choice: Name is the dictionary and menu key, Text the displayed label,
    ''' StrategyType the type it matches (-1 for First2 and Quarterlies), and Checked whether
    ''' matching markets are shown.
    ''' </summary>
    Private Class Item
        Public ReadOnly Name As String
        Public ReadOnly Text As String
        Public ReadOnly StrategyType As StrategyType
        Public Checked As Boolean

        Public Sub New(ByVal psName As String, ByVal psText As String, ByVal penStrategyType As StrategyType, ByVal pbChecked As Boolean)
            Me.Name = psName
            Me.Text = psText
            Me.StrategyType = penStrategyType
            Me.Checked = pbChecked
        End Sub
    End Class

#End Region

End Class
