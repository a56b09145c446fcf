' Provides a toolbar drop-down for choosing which market strategy types, and which expiry
' restrictions ("first two months", "quarterlies"), are shown, and filters market lists to match.
' The constructor fills moItems with one Item per filter entry. tsdmDropDown_Opening rebuilds the
' menu from those Items every time it opens, and ItemClick flips their Checked flags. Init
' attaches a ContractPosition whose Loaded and MarketAdded events end in CreateFilteredMarketList
' or UpdateFilteredMarketList, which raise MarketFilterChanged2. GetFilteredMarketList applies the
' current checks to any MarketList. LoadSettings and SaveSettings store each Item's checked state
' as an XML attribute named after the Item.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus

Public Class ToolStripMarketFilterButton
    Inherits ToolStripBetterDropDownButton
    Implements ISettings

    ''' <summary>
    ''' Each Item built here outlives every menu rebuild, so its Checked flag is the persistent
    ''' filter state. The menu items created on opening only mirror it through their Tag.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Text = "SP"

        Dim loContext As New DALLEDEX.T4Grid.Configuration.ConfigContext()

        ' Enum descriptions are looked up in the resources belonging to the StrategyType type, not
        ' in this control's own resources.
        loContext.Localize = Function(s As String) ResourceManager.GetResourceString(GetType(DALLEDEX.StrategyType), s)

        ' Distinct collapses enum members that share a value, so each underlying value gets at
        ' most one Item.
        For Each lenStrategyType As DALLEDEX.StrategyType In CType([Enum].GetValues(GetType(DALLEDEX.StrategyType)), DALLEDEX.StrategyType()).Distinct()
            Dim lbAddToList = True
            Dim lsBaseKey As String = ""
            ' Only Outright starts checked, so a fresh filter shows outrights until settings or
            ' CreateFilteredMarketList change it.
            Dim lbChecked = False
            Dim lsText As String = DALLEDEX.T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(lenStrategyType, loContext)

            Select Case lenStrategyType
                Case DALLEDEX.StrategyType.Unknown
                    lbAddToList = False
                Case DALLEDEX.StrategyType.Outright
                    lsBaseKey = "STOutrights"
                    lbChecked = True
                Case DALLEDEX.StrategyType.NormalSpread
                    lsBaseKey = "STCalSpd"
                Case DALLEDEX.StrategyType.ReverseSpread
                    lsBaseKey = "STRTCalSpd"
                Case DALLEDEX.StrategyType.Butterfly
                    lsBaseKey = "STBFly"
                Case DALLEDEX.StrategyType.InterCommoditySpread
                    lsBaseKey = "STICSpd"
                Case DALLEDEX.StrategyType.TradableRatioSpread
                    lsBaseKey = "STTRSpd"
                Case DALLEDEX.StrategyType.DoubleBox
                    lsBaseKey = "STDBSpd"
                Case DALLEDEX.StrategyType.Horizontal
                    lsBaseKey = "STHSpd"
                Case DALLEDEX.StrategyType.MovePack
                    lsBaseKey = "STMvPSpd"
                Case DALLEDEX.StrategyType.Pack
                    lsBaseKey = "STPSpd"
                Case DALLEDEX.StrategyType.PackBundle
                    lsBaseKey = "STPBSpd"
                Case DALLEDEX.StrategyType.Bundle
                    lsBaseKey = "STBSpd"
                Case DALLEDEX.StrategyType.Bstrip
                    lsBaseKey = "STBStrip"
                Case DALLEDEX.StrategyType.Ustrip
                    lsBaseKey = "STUStrip"
                Case DALLEDEX.StrategyType.ICStrip
                    lsBaseKey = "STICStrip"
                Case Else
                    ' Unlisted members get a key of "ST" followed by the member name. Covered
                    ' types are later routed to the submenu by that member name's "Covered"
                    ' prefix.
                    lsBaseKey = String.Format("ST{0}", lenStrategyType.ToString())
            End Select
            If lbAddToList Then
                Dim loItem As New Item(lsBaseKey, lsText, lenStrategyType, lbChecked)
                ' Dictionary.Add throws on a duplicate key, so a generated key must not collide
                ' with any explicit key above or with "First2" and "Quarterlies".
                moItems.Add(loItem.Name, loItem)
            End If
        Next
        ' These two entries use StrategyType -1, so the strategy-availability check in
        ' tsdmDropDown_Opening skips them. They are read by name through ShowFront2MonthsOnly and
        ' ShowQuarterliesOnly.
        Dim loFront2Months As New Item("First2", ResourceManager.GetResourceString(Me.[GetType](), "First 2 Months Only"), CType(-1, StrategyType), False)
        moItems.Add(loFront2Months.Name, loFront2Months)
        Dim loQuarterlies As New Item("Quarterlies", ResourceManager.GetResourceString(Me.[GetType](), "Quarterlies Only"), CType(-1, StrategyType), False)
        moItems.Add(loQuarterlies.Name, loQuarterlies)

        moDropDownFont = MyBase.Font
        ' tsdmDropDown is already set here because VB runs field initializers after MyBase.New and
        ' before the rest of the constructor body.
        MyBase.DropDown = tsdmDropDown

        tsdmDropDown.AutoClose = True
        tsdmDropDown.Renderer = APIPlus.StandardRenderer.DefaultBorderlessDropDownRenderer()
        moCoveredDropDown.Renderer = APIPlus.StandardRenderer.DefaultBorderlessDropDownRenderer()
    End Sub

    ''' <summary>
    ''' Holds the Covered-type items shown under the "Covereds" parent entry. Its Closing handler
    ''' keeps it open while the mouse is over it.
    ''' </summary>
    Private WithEvents moCoveredDropDown As New ToolStripDropDownMenu()
    ''' <summary>
    ''' Records the user's latest explicit choice per menu item name. It is written by both
    ''' LoadSettings and ItemClick.
    ''' </summary>
    Private moUserCheckedItem As New Dictionary(Of String, Boolean)()

    ''' <summary>
    ''' A single filter entry. Name is its moItems key, menu item name and settings attribute name,
    ''' and Checked is the only mutable part.
    ''' </summary>
    Private Class Item
        Public ReadOnly Name As String
        Public ReadOnly Text As String
        Public ReadOnly StrategyType As DALLEDEX.StrategyType
        Public [Checked] As Boolean

        Public Sub New(psName As String, psText As String, penStrategyType As DALLEDEX.StrategyType, pbChecked As Boolean)
            Name = psName
            Text = psText
            StrategyType = penStrategyType
            [Checked] = pbChecked
        End Sub
    End Class

    ''' <summary>
    ''' mbIsDisposed makes a repeated Dispose a no-op. Handlers are removed before the position is
    ''' disposed. The ContractPosition passed to Init is disposed here, so this control owns it.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not mbIsDisposed Then
                mbIsDisposed = True
                DeregisterContractPositionEvents()
                If moContractPosition IsNot Nothing Then
                    moContractPosition.Dispose()
                End If
                moContractPosition = Nothing
                tsdmDropDown.Dispose()
                moCoveredDropDown.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Raised at the end of every CreateFilteredMarketList call, and by UpdateFilteredMarketList
    ''' when a newly added live market passes the filter.
    ''' </summary>
    Public Event MarketFilterChanged2()

    ''' <summary>
    ''' Detaches from any earlier position first so its events stop arriving. The earlier position
    ''' is not disposed here.
    ''' </summary>
    Public Sub Init(poContractPosition As ContractPosition)
        If moContractPosition IsNot Nothing Then
            DeregisterContractPositionEvents()
        End If

        moContractPosition = poContractPosition

        RegisterContractPositionEvents()

        ' A position that is already ready with a complete market list is handled immediately
        ' rather than waiting for a Loaded event.
        If moContractPosition.IsReady AndAlso moContractPosition.Markets.Complete() Then
            moContractPosition_Loaded()
        End If
    End Sub

    ''' <summary>
    ''' Keeps markets that are non-null, enabled, not delisted before yesterday and whose strategy
    ''' type is checked. The expiry restrictions then apply to the market and to every leg. Results
    ''' follow the order of poMarkets.Sorted().
    ''' </summary>
    Public Function GetFilteredMarketList(poMarkets As MarketList) As List(Of Market)
        Dim loResult = New List(Of Market)()

        Try
            Dim lbShowFront2MonthsOnly = ShowFront2MonthsOnly()
            Dim lbShowQuarterliesOnly = ShowQuarterliesOnly()

            If poMarkets IsNot Nothing AndAlso poMarkets.Count > 0 Then
                ' The cutoff is one day before remote time, so a market delisted within the last
                ' 24 hours still passes.
                Dim ldtMinDate As DateTime = GlobalCore.Host.RemoteTime().AddDays(-1)

                For Each loMarket In poMarkets.Sorted()
                    If loMarket IsNot Nothing AndAlso loMarket.Enabled AndAlso loMarket.DelistDate > ldtMinDate Then
                        Dim lbAdd = IsInFilter(loMarket.StrategyType)
                        If lbShowFront2MonthsOnly And lbAdd Then
                            ' Both the market and every leg must be first or second by expiry. A
                            ' market with no legs is judged on its own expiry alone.
                            If poMarkets.IsMarketFirstOrSecond(loMarket.ExpiryDate) Then
                                For lnJ = 0 To loMarket.Legs.Count - 1
                                    Dim loLeg = loMarket.Legs(lnJ)

                                    If Not poMarkets.IsMarketFirstOrSecond(loLeg.Market.ExpiryDate()) Then
                                        lbAdd = False
                                        Exit For
                                    End If
                                Next lnJ
                            Else
                                lbAdd = False
                            End If
                        End If

                        If lbShowQuarterliesOnly And lbAdd Then
                            ' Expiry month divisible by 3. For example, June (6 Mod 3 = 0) passes
                            ' and May (5 Mod 3 = 2) is dropped, and any non-quarterly leg drops
                            ' the whole market.
                            If loMarket.GetExpiryDate().Month Mod 3 = 0 Then
                                For lnJ = 0 To loMarket.Legs.Count - 1
                                    Dim loLeg = loMarket.Legs(lnJ)

                                    If loLeg.Market.GetExpiryDate().Month Mod 3 <> 0 Then
                                        lbAdd = False
                                        Exit For
                                    End If
                                Next lnJ
                            Else
                                lbAdd = False
                            End If
                        End If

                        If lbAdd Then
                            loResult.Add(loMarket)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' After an exception, the markets collected before it are still returned.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return loResult
    End Function

    ''' <summary>
    ''' Only attributes whose names match an existing Item are applied, and unparsable values become
    ''' False. A Nothing node leaves every default untouched. STSynthetic exists only after a SYN
    ''' opening, so an attribute for it is skipped before then.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        If poNode IsNot Nothing Then
            For Each loAttribute As XmlAttribute In poNode.Attributes
                Dim loItem As Item = Nothing

                If moItems.TryGetValue(loAttribute.Name, loItem) Then
                    Dim lbChecked As Boolean = False

                    If Not Boolean.TryParse(loAttribute.Value, lbChecked) Then
                        lbChecked = False
                    End If

                    loItem.Checked = lbChecked
                    moUserCheckedItem(loAttribute.Name) = lbChecked
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' CStr of a Boolean gives "True" or "False", which Boolean.TryParse in LoadSettings reads
    ''' back.
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        For Each loItem In moItems.Values
            modGlobal.SaveAttribute(poNode, loItem.Name, CStr(loItem.Checked))
        Next
    End Sub

    ''' <summary>
    ''' Toggles the clicked entry only when the click lands outside its rightmost 32 pixels.
    ''' CreateFilteredMarketList runs in either case.
    ''' </summary>
    Private Sub ItemClick(sender As Object, e As EventArgs)
        Dim loItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)

        If loItem IsNot Nothing Then
            ' For an item 200 pixels wide, the hit area spans its left 168 pixels.
            Dim loRect = New Rectangle(loItem.Bounds.Location, New Size(loItem.Bounds.Width - 32, loItem.Bounds.Height))
            ' Control.MousePosition is in screen coordinates. It is converted into the parent
            ' strip's client space to compare with Bounds.
            Dim loPoint = loItem.GetCurrentParent().PointToClient(Control.MousePosition)

            If loRect.Contains(loPoint) Then
                ' Looked up by item Name, so this is Nothing when the Covereds parent isn't in the
                ' current menu.
                Dim tsdmCovered As ToolStripMenuItem = TryCast(tsdmDropDown.Items("STCOVEREDS"), ToolStripMenuItem)

                loItem.[Checked] = Not loItem.[Checked]
                moUserCheckedItem(loItem.Name) = loItem.[Checked]

                ' Filter entries carry their Item in Tag, while the Covereds parent has none.
                ' Toggling the parent pushes its new state onto every child and its Item.
                If loItem.Tag IsNot Nothing Then
                    DirectCast(loItem.Tag, Item).[Checked] = loItem.[Checked]
                ElseIf loItem.Name = "STCOVEREDS" Then
                    If tsdmCovered IsNot Nothing Then
                        For Each ltsmiItem As ToolStripMenuItem In tsdmCovered.DropDownItems
                            If ltsmiItem.Tag Is Nothing Then
                                ltsmiItem.Checked = loItem.Checked
                            Else
                                Dim invmItem = DirectCast(ltsmiItem.Tag, Item)

                                invmItem.Checked = loItem.[Checked]
                                ltsmiItem.Checked = loItem.Checked
                                moUserCheckedItem(ltsmiItem.Name) = ltsmiItem.Checked
                            End If
                        Next
                    End If
                End If

                ' The parent's check is recomputed from its tagged children. With three children
                ' and one unchecked, the parent becomes unchecked. With no children, lbOK stays
                ' True and the parent is checked.
                If tsdmCovered IsNot Nothing Then
                    Dim lbOK = True

                    For Each loSubItem As ToolStripMenuItem In tsdmCovered.DropDownItems
                        If loSubItem.Tag IsNot Nothing Then
                            If Not loSubItem.Checked Then
                                lbOK = False
                                Exit For
                            End If
                        End If
                    Next

                    If lbOK Then
                        If Not tsdmCovered.Checked Then
                            tsdmCovered.Checked = True
                        End If
                    Else
                        If tsdmCovered.Checked Then
                            tsdmCovered.Checked = False
                        End If
                    End If
                End If
            End If

            CreateFilteredMarketList()
        End If
    End Sub

    ''' <summary>
    ''' Called on the first Loaded or MarketAdded event. It passes the position's own Market so that
    ''' market's strategy type becomes checked.
    ''' </summary>
    Private Sub InitialiseMarkets()
        Try
            If moContractPosition IsNot Nothing Then
                If moContractPosition.IsReady Then
                    CreateFilteredMarketList(moContractPosition.Market)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Only the first Item with the given strategy type is changed.
    ''' </summary>
    Private Sub ToggleStrategy(penStrategyType As DALLEDEX.StrategyType, pbChecked As Boolean)
        For Each loItem In moItems.Values
            If penStrategyType = loItem.StrategyType Then
                loItem.[Checked] = pbChecked
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for types without an Item, such as Unknown, which the constructor skips.
    ''' </summary>
    Private Function GetMenuFromStrategyType(penStrategyType As DALLEDEX.StrategyType) As Item
        Try
            For Each loItem In moItems.Values
                If penStrategyType = loItem.StrategyType Then
                    Return loItem
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Indexing a missing key throws KeyNotFoundException, which is caught here and yields False.
    ''' </summary>
    Private Function ShowFront2MonthsOnly() As Boolean
        Try
            Dim loItem = moItems("First2")

            If loItem IsNot Nothing Then
                Return loItem.Checked
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return False
    End Function

    Private Function ShowQuarterliesOnly() As Boolean
        Try
            Dim loItem = moItems("Quarterlies")

            If loItem IsNot Nothing Then
                Return loItem.Checked
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Works in two phases. Under the read lock it checks whether any live market's strategy type
    ''' is already checked. It then force-checks the passed market's type and, if nothing live was
    ''' checked, falls back to Outright or to the first market's type, so the filter is not left
    ''' empty.
    ''' </summary>
    Private Sub CreateFilteredMarketList(Optional market As Market = Nothing)
        Dim ldtRemoteTime As DateTime = GlobalCore.Host.RemoteTime().AddDays(-1)
        Dim lbHasActiveOnce As Boolean = False
        Dim lbHasSpreadInList As Boolean = False

        ' The lock is released in Finally, so an exception during the scan does not leave it held.
        GlobalCore.Host.EnterReadLock("ToolStripMarketFilterButton::CreateFilteredMarketList", -1)
        Try
            If moContractPosition IsNot Nothing Then
                For Each loMarket As Market In moContractPosition.Markets
                    If loMarket.DelistDate > ldtRemoteTime Then
                        If loMarket.StrategyType = StrategyType.Outright Then
                            ' Set only when an Outright appears before the loop stops. If the loop
                            ' stops early, lbHasActiveOnce is True and this flag is no longer
                            ' consulted.
                            lbHasSpreadInList = True
                        End If

                        Dim toolStripMenuItem As Item = GetMenuFromStrategyType(loMarket.StrategyType)

                        If toolStripMenuItem IsNot Nothing AndAlso toolStripMenuItem.[Checked] Then
                            lbHasActiveOnce = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            GlobalCore.Host.ExitLock("ToolStripMarketFilterButton::CreateFilteredMarketList")
        End Try

        Try
            If moContractPosition IsNot Nothing AndAlso moContractPosition.IsReady() Then
                Tracing.InfoTrace("ToolStripMarketFilterButton::CreateFilteredMarketList [{0}\{1}]", moContractPosition.ExchangeID, moContractPosition.ContractID)

                ' lbHasActiveOnce was computed before this forced check, so the fallback below may
                ' still check Outright or the first market's type in the same call.
                If market IsNot Nothing Then
                    If market.DelistDate > ldtRemoteTime Then
                        Dim toolStripMenuItem As Item = GetMenuFromStrategyType(market.StrategyType)

                        If toolStripMenuItem IsNot Nothing Then
                            If Not toolStripMenuItem.[Checked] Then
                                toolStripMenuItem.[Checked] = True
                            End If
                        End If
                    End If
                End If

                If Not lbHasActiveOnce Then
                    If lbHasSpreadInList Then
                        ToggleStrategy(DALLEDEX.StrategyType.Outright, True)
                    Else
                        ' find first and switch
                        If moContractPosition.Markets.Count > 0 Then
                            ' The first market is taken without the delisting cutoff applied to
                            ' the scan.
                            Dim lsFirst As Item = GetMenuFromStrategyType(moContractPosition.Markets.GetFirstMarket().StrategyType)
                            If lsFirst IsNot Nothing Then
                                lsFirst.Checked = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        ' Raised even when either phase threw, so listeners always get a chance to refresh.
        RaiseEvent MarketFilterChanged2()
    End Sub

    ''' <summary>
    ''' Incremental path for one added market. It changes no checks and only raises the event when
    ''' that market is live and its type is checked. The caller guarantees poNewMarket is not
    ''' Nothing.
    ''' </summary>
    Private Sub UpdateFilteredMarketList(poNewMarket As Market)
        If moContractPosition IsNot Nothing AndAlso moContractPosition.IsReady() Then
            If poNewMarket.DelistDate > GlobalCore.Host.RemoteTime().AddDays(-1) Then
                If IsInFilter(poNewMarket.StrategyType) Then
                    Tracing.InfoTrace("ToolStripMarketFilterButton::UpdateFilteredMarketList [{0}\{1}\{2}] raising event", moContractPosition.ExchangeID, moContractPosition.ContractID, poNewMarket)
                    RaiseEvent MarketFilterChanged2()
                Else
                    Tracing.InfoTrace("ToolStripMarketFilterButton::UpdateFilteredMarketList [{0}\{1}\{2}] ignoring", moContractPosition.ExchangeID, moContractPosition.ContractID, poNewMarket)
                End If
            Else
                Tracing.InfoTrace("ToolStripMarketFilterButton::UpdateFilteredMarketList [{0}\{1}\{2}] ignoring expired market", moContractPosition.ExchangeID, moContractPosition.ContractID, poNewMarket)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the first Item whose strategy type matches. Types with no Item count as filtered out.
    ''' </summary>
    Private Function IsInFilter(penStrategyType As DALLEDEX.StrategyType) As Boolean
        Try
            For Each loItem In moItems.Values
                If penStrategyType = loItem.StrategyType Then
                    Return loItem.Checked
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return False
    End Function

    Private moContractPosition As ContractPosition

    ''' <summary>
    ''' Read when the menu is rebuilt on opening. Items already shown keep their old font until the
    ''' next opening.
    ''' </summary>
    <Obsolete("Setting this causes slow OnLayout calls", False)> _
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property DropDownFont() As Font
        Get
            Return moDropDownFont
        End Get
        Set
            moDropDownFont = value
        End Set
    End Property

    ''' <summary>
    ''' Guards against attaching the same handlers twice, which would deliver each event twice.
    ''' </summary>
    Private mbContractPositionRegistered As Boolean = False

    ''' <summary>
    ''' Does nothing after disposal, so a late Init cannot re-attach handlers.
    ''' </summary>
    Private Sub RegisterContractPositionEvents()
        If Not mbIsDisposed Then
            If moContractPosition IsNot Nothing Then
                If Not mbContractPositionRegistered Then
                    AddHandler moContractPosition.MarketAdded, AddressOf moContractPosition_MarketAdded
                    AddHandler moContractPosition.Loaded, AddressOf moContractPosition_Loaded

                    mbContractPositionRegistered = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' RemoveHandler for a handler that isn't attached does nothing, so this is harmless when
    ''' called without a prior registration.
    ''' </summary>
    Private Sub DeregisterContractPositionEvents()
        If moContractPosition IsNot Nothing Then
            RemoveHandler moContractPosition.MarketAdded, AddressOf moContractPosition_MarketAdded
            RemoveHandler moContractPosition.Loaded, AddressOf moContractPosition_Loaded

            mbContractPositionRegistered = False
        End If
    End Sub

    ''' <summary>
    ''' Both position handlers hand the work to modGlobal.GUIInvoke on the Owner instead of running
    ''' it in the event call itself.
    ''' </summary>
    Private Sub moContractPosition_Loaded()
        If Not mbIsDisposed Then
            modGlobal.GUIInvoke(MyBase.Owner, New System.Windows.Forms.MethodInvoker(AddressOf ContractPositionMarketLoaded), Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' The first callback runs InitialiseMarkets, and later reloads recompute the filter against
    ''' the position's Market.
    ''' </summary>
    Private Sub ContractPositionMarketLoaded()
        Try
            If Not mbIsDisposed Then
                If Not mblnInitialized Then
                    mblnInitialized = True
                    InitialiseMarkets()
                Else
                    CreateFilteredMarketList(moContractPosition.Market)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The market is wrapped in an object array to match the MarketAddedEventHandler signature used
    ''' for the invoke.
    ''' </summary>
    Private Sub moContractPosition_MarketAdded(poMarket As Market)
        If Not mbIsDisposed Then
            modGlobal.GUIInvoke(MyBase.Owner, New ContractPosition.MarketAddedEventHandler(AddressOf ContractPositionMarketAdded), New Object() {poMarket}, True)
        End If
    End Sub

    ''' <summary>
    ''' mblnInitialized is shared with ContractPositionMarketLoaded, so whichever event arrives
    ''' first does the initial setup.
    ''' </summary>
    Private Sub ContractPositionMarketAdded(market As Market)
        Try
            If Not mbIsDisposed Then
                If Not mblnInitialized Then
                    mblnInitialized = True
                    InitialiseMarkets()
                Else
                    If market IsNot Nothing Then
                        UpdateFilteredMarketList(market)
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Private Sub tsdmDropDown_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles tsdmDropDown.Closed
    End Sub

    ''' <summary>
    ''' Keeps the Covereds submenu open while the mouse is over one of its items, so clicking a
    ''' child does not dismiss it.
    ''' </summary>
    Private Sub moCoveredDropDown_Closing(sender As Object, e As ToolStripDropDownClosingEventArgs) Handles moCoveredDropDown.Closing
        Dim lbOver As Boolean = False
        Dim loDropDown As ToolStripDropDown = TryCast(sender, ToolStripDropDown)

        If loDropDown IsNot Nothing Then
            For Each loDropDownItem As ToolStripItem In loDropDown.Items
                Dim point As Point = loDropDownItem.GetCurrentParent().PointToClient(Control.MousePosition)

                If loDropDownItem.Bounds.Contains(point) Then
                    lbOver = True
                    Exit For
                End If
            Next
        End If

        If lbOver Then
            ' Cancel the close event
            e.Cancel = True
        Else
            ' Don't cancel the close event
        End If
    End Sub

    ''' <summary>
    ''' Cancels closing while the mouse is over a main menu item. A real close clears both item
    ''' lists, because Opening rebuilds them from moItems.
    ''' </summary>
    Private Sub tsdmDropDown_Closing(sender As Object, e As ToolStripDropDownClosingEventArgs) Handles tsdmDropDown.Closing
        Try
            Dim lbOver As Boolean = False

            For Each loDropDownItem As ToolStripItem In tsdmDropDown.Items
                Dim point As Point = tsdmDropDown.PointToClient(Control.MousePosition)

                If loDropDownItem.Bounds.Contains(point) Then
                    lbOver = True
                    Exit For
                End If
            Next

            If lbOver Then
                ' Cancel the close event
                e.Cancel = True
            Else
                ' Don't cancel the close event
                tsdmDropDown.Items.Clear()
                moCoveredDropDown.Items.Clear()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the menu from moItems on every opening. SortedList keys fix the order: "_1" to "_4"
    ''' hold Outrights or Synthetic, First2, Quarterlies and a separator, while other entries sort
    ''' by display text.
    ''' </summary>
    Private Sub tsdmDropDown_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles tsdmDropDown.Opening
        Dim llstItem As New SortedList(Of String, ToolStripItem)()
        Dim llstCoveredItem As New SortedList(Of String, ToolStripItem)()

        ' The Covereds parent gets the name "STCOVEREDS", which ItemClick uses to find it and to
        ' recognise clicks on it.
        Dim tsdmCovered = New ToolStripBetterMenuItem(ResourceManager.GetResourceString(Me.[GetType](), "Covereds"), AddressOf ItemClick, "STCOVEREDS")

        tsdmCovered.BackColor = Color.FromArgb(249, 248, 247)
        tsdmCovered.Font = moDropDownFont

        tsdmCovered.DropDown = moCoveredDropDown

        ' Keys are display texts, so two entries with the same text would make SortedList.Add
        ' throw.
        llstItem.Add(tsdmCovered.Text, tsdmCovered)

        Dim llstStrategyTypeList As List(Of StrategyType)

        ' Uses the contract's own strategy types once its market list is complete, and otherwise
        ' the global market data's.
        If moContractPosition IsNot Nothing AndAlso moContractPosition.Contract.MarketListComplete Then
            llstStrategyTypeList = New List(Of StrategyType)(moContractPosition.Contract.Markets.StrategyTypes)
        Else
            llstStrategyTypeList = New List(Of StrategyType)(GlobalCore.Host.MarketData.Markets.StrategyTypes)
        End If

        ' For a SYN position, STOutrights is swapped once for a checked STSynthetic entry with
        ' StrategyType 0. Once STOutrights is removed, this branch does not run again.
        If moContractPosition IsNot Nothing AndAlso moContractPosition.ExchangeID = "SYN" Then
            If moItems.ContainsKey("STOutrights") Then
                moItems.Remove("STOutrights")

                Dim loItem As New Item("STSynthetic", ResourceManager.GetResourceString(Me.[GetType](), "Synthetic"), CType(0, StrategyType), True)

                moItems.Add(loItem.Name, loItem)
            End If
        End If

        For Each loItem In moItems.Values
            Dim lbAdd As Boolean = True

            ' The -1 pseudo entries and the 0-valued entry are always shown. Every other entry
            ' appears only if its type exists in the available list.
            If loItem.StrategyType <> -1 AndAlso loItem.StrategyType <> 0 Then
                If Not llstStrategyTypeList.Contains(loItem.StrategyType) Then
                    ' Not found so remove the strategy type
                    lbAdd = False
                End If
            End If

            If lbAdd Then
                Dim tsmiMenuItem As New ToolStripBetterMenuItem(loItem.Text, AddressOf ItemClick, loItem.Name)

                tsmiMenuItem.Tag = loItem
                tsmiMenuItem.Checked = loItem.Checked

                tsmiMenuItem.BackColor = Color.FromArgb(249, 248, 247)
                tsmiMenuItem.Font = moDropDownFont
                tsmiMenuItem.TextAlign = ContentAlignment.MiddleLeft

                If loItem.Name = "STOutrights" Then
                    llstItem.Add("_1", tsmiMenuItem)
                ElseIf loItem.Name = "STSynthetic" Then
                    llstItem.Add("_1", tsmiMenuItem)
                ElseIf loItem.Name = "First2" Then
                    llstItem.Add("_2", tsmiMenuItem)
                ElseIf loItem.Name = "Quarterlies" Then
                    llstItem.Add("_3", tsmiMenuItem)
                    llstItem.Add("_4", New ToolStripSeparator())
                ElseIf loItem.StrategyType.ToString().StartsWith("Covered") Then
                    llstCoveredItem.Add(tsmiMenuItem.Text, tsmiMenuItem)
                Else
                    llstItem.Add(tsmiMenuItem.Text, tsmiMenuItem)
                End If
            End If
        Next

        For Each ltsmiCovered As ToolStripItem In llstCoveredItem.Values
            tsdmCovered.DropDownItems.Add(ltsmiCovered)
        Next

        ' Hidden when no Covered types are available, so ItemClick then finds no children to
        ' update.
        tsdmCovered.Visible = tsdmCovered.DropDownItems.Count > 0

        ' The parent starts unchecked and is checked only when every child is checked, matching
        ' the rule ItemClick applies.
        Dim lbAllChecked As Boolean = True

        For Each loSubItem As ToolStripBetterMenuItem In tsdmCovered.DropDownItems
            If Not loSubItem.Checked Then
                lbAllChecked = False
            End If
        Next

        If lbAllChecked Then
            tsdmCovered.Checked = True
        End If

        For Each ltsmi As ToolStripItem In llstItem.Values
            tsdmDropDown.Items.Add(ltsmi)
        Next

        e.Cancel = False
    End Sub

    Private WithEvents tsdmDropDown As ToolStripDropDownMenu = New ToolStripDropDownMenu()

    Private moDropDownFont As Font = Nothing

    ''' <summary>
    ''' The central filter state, keyed by Item.Name. Every lookup by strategy type scans its values
    ''' in order.
    ''' </summary>
    Private moItems As New Dictionary(Of String, Item)()

    Private mbIsDisposed As Boolean = False
    ''' <summary>
    ''' Set by whichever position event arrives first, to choose between initial setup and a later
    ''' refresh.
    ''' </summary>
    Private mblnInitialized As Boolean = False
End Class
