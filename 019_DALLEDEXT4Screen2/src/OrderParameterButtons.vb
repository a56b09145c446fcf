' A horizontal strip of toggle and drop-down buttons that shows and edits the order parameters
' held in a shared OrderParameterConfig. Init stores the config, assigns button images and builds
' the order-type, activation and OCO lists from the market's contract type, its supported order
' types, user settings and user role. It then lays the buttons out left to right and copies config
' state onto them; Load does both if the handle did not exist yet. Each button handler writes its
' value into the config between BeginUpdates and EndUpdates, then calls RaiseConfigChanged. The
' config's ConfigurationChanged event drives UpdateOrderToolbarDisplay, which pushes state back
' onto the buttons under a reentrancy flag.
Imports DALLEDEX.APIPlus.ListItemScheduleBuilder
Imports DALLEDEX.APIPlus

Public Class OrderParameterButtons

#Region " Properties "
    ' Order Parameter buttons
    Private WithEvents moConfig As OrderParameterConfig
    Private mblnShowPopupEditButton As Boolean = False              ' show button to display order parameter popup window.
    ''' <summary>
    ''' Reentrancy guard for UpdateOrderToolbarDisplay. Setting a button's Checked there fires its
    ''' CheckedChanged handler, which writes back to moConfig and calls RaiseConfigChanged. While
    ''' the flag is set, any nested call returns at once.
    ''' </summary>
    Private mblnUpdatingOrderToolbarDisplay As Boolean = False      ' don't update toolbar redundantly.

#End Region

#Region " Constructors "
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
#End Region

#Region " Control Events "

    ''' <summary>
    ''' Init must run before the user can click a button, because the CheckedChanged handlers use
    ''' moConfig without a null check. It can be called again with a new config. Each Create* method
    ''' clears its list first, so rebuilding does not add duplicate items.
    ''' </summary>
    Public Sub Init(config As OrderParameterConfig)
        moConfig = config

        Me.bcbTrail.ImageResource = PngResource.Trailing
        Me.bcbTrail.DynamicImageMode = DynamicImageMode.StretchFit
        Me.bcbMX.ImageResource = PngResource.MaxShow
        Me.bcbMX.DynamicImageMode = DynamicImageMode.StretchFit
        Me.bcbGTC.ImageResource = PngResource.TimeInForce_AllOrNone_GTC
        Me.bcbGTC.DynamicImageMode = DynamicImageMode.StretchFit
        Me.bcbAlert.ImageResource = PngResource.Alarm64
        Me.bcbAlert.DynamicImageMode = DynamicImageMode.StretchFit

        ' The lists are built before sizing because UpdateOrderToolbarSizes reads each list's item
        ' count to choose a 24- or 36-pixel slot.
        CreatePriceTypeList()
        CreateActivationList()
        CreateOCOList()

        ' Before the handle exists, layout and sync are left to the Load handler, which runs these
        ' same two calls.
        If Me.IsHandleCreated Then
            UpdateOrderToolbarSizes()
            UpdateOrderToolbarDisplay()
        End If

    End Sub

    ''' <summary>
    ''' Packs the visible buttons into one 24-pixel-high row using a running left edge. Each shown
    ''' button is placed at that edge, which then moves to the button's Right. Hidden buttons get
    ''' width 0 and keep their old location, so they take no space. Example: a non-index market
    ''' without VPT, with MinExe and GTC supported, alpha off and the edit button hidden. Trail
    ''' covers 0–24 and MX 24–48. Order types with lists of 1, 2 and 1 items take 24+36+24=84,
    ''' covering 48–132. Two OCO items take 36, reaching 168. GTC reaches 192 and one activation
    ''' item reaches 216, so Width becomes 216.
    ''' </summary>
    Private Sub UpdateOrderToolbarSizes()
        Try

            ' Zero width is how a button is hidden in this layout; only the height of 24 is kept.
            Dim tsButtonSize As New Size(0, 24)
            Dim tsButtonSquareSM As New Size(24, 24)

            ' Without a config or market nothing is moved or resized, and the control keeps its
            ' current size.
            If moConfig IsNot Nothing AndAlso moConfig.Market IsNot Nothing Then
                ' Next free x position in the row. Each visible button is placed here, then the
                ' position moves to that button's Right edge.
                Dim loLeftLoc As New Point(0, 0)


                ' Trailing checkbox button
                If moConfig.Market.Contract.ContractType <> ContractType.Index AndAlso moConfig.Market.VPT Is Nothing Then
                    ' The trailing button is shown only when the contract is not an Index and the
                    ' market's VPT is Nothing. Each Size and Location is assigned only when it
                    ' differs, so repeated calls from Init, Load and FontChanged leave unchanged
                    ' buttons alone.
                    If bcbTrail.Size <> tsButtonSquareSM Then
                        bcbTrail.Size = tsButtonSquareSM
                    End If

                    If bcbTrail.Location <> loLeftLoc Then
                        bcbTrail.Location = loLeftLoc
                    End If
                    ' Only visible buttons advance the left edge. This is why the order of these
                    ' blocks sets the on-screen order of the buttons.
                    loLeftLoc = New Point(bcbTrail.Right, 0)
                Else
                    ' The hidden branch only collapses the width. The stale Location does not
                    ' matter because a zero-width control takes no room.
                    If bcbTrail.Size <> tsButtonSize Then
                        bcbTrail.Size = tsButtonSize
                    End If

                End If

                'Minimum Max
                If moConfig.Market.IsOrderTypeSupported(OrderType.MinExe) Then
                    ' MX is shown only when the market supports OrderType.MinExe.
                    If bcbMX.Size <> tsButtonSquareSM Then
                        bcbMX.Size = tsButtonSquareSM
                    End If

                    If bcbMX.Location <> loLeftLoc Then
                        bcbMX.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(bcbMX.Right, 0)
                Else
                    If bcbMX.Size <> tsButtonSize Then
                        bcbMX.Size = tsButtonSize
                    End If

                End If

                ' Order Types
                ' Set buttons to fixed width size;
                ' Count buttons to display;
                If True Then
                    ' The order-type strip is always placed, whatever the market. Its width is the
                    ' sum of per-list slots: 36 for a list with more than one item, 24 otherwise.
                    ' For example, lists of 1, 3 and 1 items give 24+36+24=84. An empty collection
                    ' gives width 0.
                    Dim nTotalWidth As Integer = 0
                    ' The enumeration yields the DropDownItemList groups that SetTabs produced in
                    ' CreatePriceTypeList, where each item was given its own name or "TheRest" as
                    ' ParentListName.
                    For Each oCurList As DropDownItemList In ddOrderTypes
                        If oCurList.Count > 1 Then
                            ' the DropDown item takes a wider slot
                            nTotalWidth += 36
                        Else
                            nTotalWidth += 24
                        End If
                    Next

                    'set our new size and location
                    Dim newSize = New Size(nTotalWidth, tsButtonSize.Height)
                    If ddOrderTypes.Size <> newSize Then
                        ddOrderTypes.Size = newSize
                    End If
                    If ddOrderTypes.Location <> loLeftLoc Then
                        ddOrderTypes.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(ddOrderTypes.Right, 0)
                End If

                ' OCOs
                If moConfig.Market.Contract.ContractType <> ContractType.Index Then
                    Dim oNewSize As Size
                    ' CreateOCOList adds OCO always and Auto OCO only when VPT is Nothing. So this
                    ' slot is 36 wide with both items and 24 with OCO alone.
                    If ddcbOCOs.Count > 1 Then
                        ' the DropDown item takes a wider slot
                        oNewSize = New Size(36, 24)
                    Else
                        oNewSize = New Size(24, 24)
                    End If

                    If ddcbOCOs.Size <> oNewSize Then
                        ddcbOCOs.Size = oNewSize
                    End If
                    If ddcbOCOs.Location <> loLeftLoc Then
                        ddcbOCOs.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(ddcbOCOs.Right, 0)
                Else
                    If ddcbOCOs.Size <> tsButtonSize Then
                        ddcbOCOs.Size = tsButtonSize
                    End If

                End If

                ' GTC Button
                If moConfig.Market.IsOrderTypeSupported(OrderType.GTC) Then
                    ' GTC is shown only when the market supports OrderType.GTC.
                    If bcbGTC.Size <> tsButtonSquareSM Then
                        bcbGTC.Size = tsButtonSquareSM
                    End If

                    If bcbGTC.Location <> loLeftLoc Then
                        bcbGTC.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(bcbGTC.Right, 0)
                Else
                    If bcbGTC.Size <> tsButtonSize Then
                        bcbGTC.Size = tsButtonSize
                    End If

                End If

                ' Activation Types
                If moConfig.Market.Contract.ContractType <> ContractType.Index Then
                    Dim oNewSize As Size
                    ' The activation list can hold zero to three items (see CreateActivationList).
                    ' Zero or one item both get the 24-pixel slot.
                    If ddcbActivation.Count > 1 Then
                        ' the DropDown item takes a wider slot
                        oNewSize = New Size(36, 24)
                    Else
                        oNewSize = New Size(24, 24)
                    End If

                    If ddcbActivation.Size <> oNewSize Then
                        ddcbActivation.Size = oNewSize
                    End If
                    If ddcbActivation.Location <> loLeftLoc Then
                        ddcbActivation.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(ddcbActivation.Right, 0)
                Else
                    If ddcbActivation.Size <> tsButtonSize Then
                        ddcbActivation.Size = tsButtonSize
                    End If

                End If

                ' Alert button
                If APIPlus.Settings.IsAlpha() Then
                    ' The alert button is shown only when APIPlus.Settings.IsAlpha() returns True,
                    ' independent of the market.
                    If bcbAlert.Size <> tsButtonSquareSM Then
                        bcbAlert.Size = tsButtonSquareSM
                    End If

                    If bcbAlert.Location <> loLeftLoc Then
                        bcbAlert.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(bcbAlert.Right, 0)
                Else
                    If bcbAlert.Size <> tsButtonSize Then
                        bcbAlert.Size = tsButtonSize
                    End If
                End If

                ' Popup Edit button
                If Me.ShowPopupEditButton Then
                    ' The edit button is a narrow 12-pixel strip. When shown, it is last in the
                    ' row and the control's width ends at its right edge.
                    Dim oNewSize As New Size(12, 24)
                    If bbEditOrderParameters.Size <> oNewSize Then
                        bbEditOrderParameters.Size = oNewSize
                    End If

                    If bbEditOrderParameters.Location <> loLeftLoc Then
                        bbEditOrderParameters.Location = loLeftLoc
                    End If
                    loLeftLoc = New Point(bbEditOrderParameters.Right, 0)

                    ' Height is forced to 24 in both branches so the control always matches the
                    ' button row.
                    If Me.Height <> 24 Then Me.Height = 24
                    If Me.Width <> bbEditOrderParameters.Right Then Me.Width = bbEditOrderParameters.Right
                Else
                    ' With the edit button hidden, it collapses like the others, and the width
                    ' comes from the running left edge instead.
                    If bbEditOrderParameters.Size <> tsButtonSize Then
                        bbEditOrderParameters.Size = tsButtonSize
                    End If

                    If Me.Height <> 24 Then Me.Height = 24
                    ' Without the edit button, the control's width ends at the right edge of
                    ' the last laid-out button.
                    If Me.Width <> loLeftLoc.X Then Me.Width = loLeftLoc.X
                End If

            End If


        Catch ex As Exception
            ' Any exception is only traced, so the row can be left partly laid out.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Changing this does not trigger a relayout. It takes effect on the next
    ''' UpdateOrderToolbarSizes, which runs from Init (once the handle exists), Load or a font
    ''' change.
    ''' </summary>
    Public Property ShowPopupEditButton As Boolean
        Get
            Return mblnShowPopupEditButton
        End Get
        Set(value As Boolean)
            mblnShowPopupEditButton = value
        End Set
    End Property

    ''' <summary>
    ''' This is the pattern shared by every button handler. The value is written inside
    ''' BeginUpdates, and EndUpdates plus RaiseConfigChanged sit in Finally so the pair stays
    ''' balanced even if the assignment throws. When the change came from UpdateOrderToolbarDisplay,
    ''' the guard flag stops the resulting resync from recursing.
    ''' </summary>
    Private Sub bcbGTC_CheckedChanged(sender As Object, e As EventArgs) Handles bcbGTC.CheckedChanged
        Try
            moConfig.BeginUpdates()
            moConfig.GTCChecked = bcbGTC.Checked
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try
    End Sub

    Private Sub bcbMX_CheckedChanged(sender As Object, e As EventArgs) Handles bcbMX.CheckedChanged
        Try
            moConfig.BeginUpdates()
            ' The toggle state is copied straight into MaxShowChecked; no market check is done
            ' here.
            moConfig.MaxShowChecked = bcbMX.Checked
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try
    End Sub

    Private Sub bcbTrail_CheckedChanged(sender As Object, e As EventArgs) Handles bcbTrail.CheckedChanged
        Try
            moConfig.BeginUpdates()
            ' The trailing toggle maps to TrailingChecked, written the same way as the other
            ' toggles.
            moConfig.TrailingChecked = bcbTrail.Checked
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try
    End Sub

    Private Sub bcbAlert_CheckedChanged(sender As Object, e As EventArgs) Handles bcbAlert.CheckedChanged
        Try
            moConfig.BeginUpdates()
            ' The alert toggle maps to AlertsChecked.
            moConfig.AlertsChecked = bcbAlert.Checked
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try
    End Sub


    ''' <summary>
    ''' Each item's Tag holds the PriceType set in CreatePriceTypeList, so the cast recovers which
    ''' order type was picked. ParentChecked supplies the checked state of the strip. A Nothing item
    ''' skips both writes, but the Finally block still closes the update and raises the change.
    ''' </summary>
    Private Sub ddOrderTypes_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddOrderTypes.CheckedChanged

        Try
            moConfig.BeginUpdates()
            If (poDropDownItem IsNot Nothing) Then
                Dim eValue As PriceType = CType(poDropDownItem.Tag, DALLEDEX.PriceType)

                ' The displayed price type is assigned only when the picked tab differs from the
                ' current one. The checked state is written every time.
                If (eValue <> moConfig.PriceTypeDisplayed) Then
                    moConfig.PriceTypeDisplayed = eValue
                End If

                moConfig.PriceTypeChecked = poDropDownItem.ParentChecked
            End If
        Catch e As Exception
            ' Unlike the other handlers, failures here go to Trace.WriteLine under the "Error"
            ' category.
            Trace.WriteLine("VolumeButtons::ddOrderTypes_CheckedChanged Error: " & e.ToString(), "Error")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try

    End Sub

    ''' <summary>
    ''' The item's Tag holds ASO or OCO from CreateOCOList. The checked state is read from the
    ''' drop-down itself, not from the item.
    ''' </summary>
    Private Sub ddcbOCOs_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbOCOs.CheckedChanged
        Try
            moConfig.BeginUpdates()
            moConfig.OrderLinkChecked = ddcbOCOs.Checked
            moConfig.OrderLinkDisplayed = DirectCast(poDropDownItem.Tag, DALLEDEX.OrderLink)
        Catch e As Exception
            Trace.WriteLine("VolumeButtons::ddcbOCOs_CheckedChanged Error: " & e.ToString(), "Error")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try
    End Sub

    ''' <summary>
    ''' Activation items have no Tag, so the choice is made by Name. These strings must match the
    ''' names given in CreateActivationList and those passed to SelectItem in
    ''' UpdateOrderToolbarDisplay.
    ''' </summary>
    Private Sub ddcbActivation_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbActivation.CheckedChanged

        Try
            moConfig.BeginUpdates()

            Select Case poDropDownItem.Name
                Case "MarketOnClose"
                    moConfig.ActivationCatagory = ActivationCatagoryType.MarketOnClose

                Case "Activation"
                    ' Choosing "Activation" keeps the current category if it is already one of the
                    ' five activation kinds, so a Time setting survives. Any other category, such
                    ' as Queued or MarketOnClose, falls back to MarketMode.
                    Select Case moConfig.ActivationCatagory
                        Case ActivationCatagoryType.MarketMode, ActivationCatagoryType.Time,
                             ActivationCatagoryType.TradePrice, ActivationCatagoryType.BidPrice, ActivationCatagoryType.OfferPrice

                        Case Else
                            moConfig.ActivationCatagory = ActivationCatagoryType.MarketMode

                    End Select

                Case "Queued"
                    moConfig.ActivationCatagory = ActivationCatagoryType.Queued
            End Select

            ' The checked state is written after the category so both reach the config inside the
            ' same update block.
            moConfig.ActivationChecked = ddcbActivation.Checked
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            moConfig.EndUpdates()
            moConfig.RaiseConfigChanged()
        End Try

    End Sub

    ''' <summary>
    ''' Every config change, whether from these buttons or any other code holding the same config,
    ''' resyncs the checked states, selections and enabled states.
    ''' </summary>
    Private Sub moConfig_ConfigurationChanged(sender As Object, e As EventArgs) Handles moConfig.ConfigurationChanged
        UpdateOrderToolbarDisplay()
    End Sub

    ''' <summary>
    ''' This repeats the final step of Init for the case where Init ran before the handle existed.
    ''' If Init has not run yet, moConfig is Nothing and both calls do nothing.
    ''' </summary>
    Private Sub frmOrderParameterPopup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Me.IsHandleCreated Then
            UpdateOrderToolbarSizes()
            UpdateOrderToolbarDisplay()
        End If

    End Sub


    ''' <summary>
    ''' This is the config-to-buttons direction, the reverse of the CheckedChanged handlers. Sizes
    ''' are not recomputed here, so item counts only affect layout when UpdateOrderToolbarSizes
    ''' runs.
    ''' </summary>
    Private Sub UpdateOrderToolbarDisplay()
        Try
            If moConfig IsNot Nothing AndAlso Not mblnUpdatingOrderToolbarDisplay Then

                mblnUpdatingOrderToolbarDisplay = True


                ' Comparing before assigning avoids firing CheckedChanged, and with it a config
                ' write, when the button already matches.
                If bcbGTC.Checked <> moConfig.GTCChecked Then
                    bcbGTC.Checked = moConfig.GTCChecked
                End If

                If bcbMX.Checked <> moConfig.MaxShowChecked Then
                    bcbMX.Checked = moConfig.MaxShowChecked
                End If

                If bcbTrail.Checked <> moConfig.TrailingChecked Then
                    bcbTrail.Checked = moConfig.TrailingChecked
                End If

                If bcbAlert.Checked <> moConfig.AlertsChecked Then
                    bcbAlert.Checked = moConfig.AlertsChecked
                End If

                ' Checkbox states above are synced even without a market. Selections and enabled
                ' states need one.
                If moConfig IsNot Nothing AndAlso moConfig.Market IsNot Nothing Then

                    ' Items are looked up by name: PriceType.ToString() matches the Name each item
                    ' got in CreatePriceTypeList, and the same holds for OrderLink in the OCO
                    ' list.
                    ddOrderTypes.SelectItem(moConfig.PriceTypeDisplayed.ToString(), moConfig.PriceTypeChecked)

                    ddcbOCOs.SelectItem(moConfig.OrderLinkDisplayed.ToString(), moConfig.OrderLinkChecked)

                    ' The five activation kinds all share the single "Activation" item. A category
                    ' not listed here leaves the current selection unchanged.
                    Select Case moConfig.ActivationCatagory
                        Case ActivationCatagoryType.MarketOnClose
                            ddcbActivation.SelectItem("MarketOnClose", moConfig.ActivationChecked)
                        Case ActivationCatagoryType.MarketMode, ActivationCatagoryType.Time, ActivationCatagoryType.TradePrice,
                             ActivationCatagoryType.BidPrice, ActivationCatagoryType.OfferPrice
                            ddcbActivation.SelectItem("Activation", moConfig.ActivationChecked)
                        Case ActivationCatagoryType.Queued
                            ddcbActivation.SelectItem("Queued", moConfig.ActivationChecked)
                    End Select

                    ' Enabled states are asked of the config on every sync, so the config alone
                    ' decides which buttons can be used.
                    ddcbOCOs.Enabled = moConfig.IsOCOToolButtonEnabled()
                    ddcbActivation.Enabled = moConfig.IsHeldToolButtonEnabled()
                    bcbTrail.Enabled = moConfig.IsTrailingToolButtonEnabled()
                    bcbAlert.Enabled = moConfig.IsAlertsToolButtonEnabled()
                    ddOrderTypes.Enabled = moConfig.IsOrderTypesToolButtonEnabled()
                    bcbMX.Enabled = moConfig.IsMaxShowToolButtonEnabled()
                    bcbGTC.Enabled = moConfig.IsGTCToolButtonEnabled()
                End If
                ' The flag is cleared only on the normal path through this block.
                mblnUpdatingOrderToolbarDisplay = False
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Builds the order-type items from the contract type, the supported order types and the
    ''' ScreenOrderType bit flags in the contract settings. An item whose flag is set gets its own
    ''' name as ParentListName and goes first. Every other item is grouped under "TheRest" and
    ''' appended after all featured items, keeping creation order within each group.
    ''' </summary>
    Private Sub CreatePriceTypeList()
        Try
            Dim nWidth As Integer
            ' The list is cleared before the market check, so with no market the strip ends up
            ' empty and sizes to width 0.
            ddOrderTypes.Clear()

            If moConfig IsNot Nothing AndAlso moConfig.Market IsNot Nothing Then

                ' First let's loop thru to get the width we need.
                Dim loDDItemWithinWidthList As New List(Of DropDownItem)
                Dim loDDItemOutsideWidthList As New List(Of DropDownItem)
                Dim poDropDownItem As DropDownItem

                ' Stop Market, Stop Limit and Stop Same Limit are offered only for non-index
                ' contracts. Stop Market also requires OrderType.Default support.
                If (moConfig.Market.Contract.ContractType <> ContractType.Index) Then

                    If moConfig.Market.IsOrderTypeSupported(OrderType.Default) Then
                        ' Stop MK
                        Dim loDropDownItem As New DropDownItem() With {
                            .Name = PriceType.Stop.ToString(),
                            .TextDropdown = "Stop Market",
                            .Tag = PriceType.Stop,
                            .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), "Stop Market Order"),
                            .ImageResource = PngResource.Stop_64_black,
                            .DynamicImageMode = DynamicImageMode.StretchFit
                        }
                        ' Add in turns
                        If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.SM) = ScreenOrderType.SM Then
                            ' Bit test: the item is featured only when the SM bit is set in
                            ' ScreenOrderType. For example, a value holding SM and Market features
                            ' Stop Market and Market and sends the rest to "TheRest".
                            loDropDownItem.Width = 24
                            nWidth += 24
                            loDropDownItem.ParentListName = PriceType.Stop.ToString()
                            loDDItemWithinWidthList.Add(loDropDownItem)
                        Else
                            loDropDownItem.Width = 24
                            loDropDownItem.ParentListName = "TheRest"
                            loDDItemOutsideWidthList.Add(loDropDownItem)
                        End If
                    End If

                    ' Stop Limit'
                    poDropDownItem = New DropDownItem() With {
                        .Name = PriceType.StopLimit.ToString(),
                        .TextDropdown = "Stop Limit",
                        .Tag = PriceType.StopLimit,
                        .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), "Stop Limit Order"),
                        .ImageResource = PngResource.StopLimit64_black,
                        .DynamicImageMode = DynamicImageMode.StretchFit
                    }
                    ' Add in turns
                    If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.SL) = ScreenOrderType.SL Then
                        poDropDownItem.Width = 24
                        nWidth += 24
                        poDropDownItem.ParentListName = PriceType.StopLimit.ToString()
                        loDDItemWithinWidthList.Add(poDropDownItem)
                    Else
                        poDropDownItem.Width = 24
                        poDropDownItem.ParentListName = "TheRest"
                        loDDItemOutsideWidthList.Add(poDropDownItem)
                    End If


                    ' Stop Same Limit'
                    poDropDownItem = New DropDownItem() With {
                        .Name = PriceType.StopSameLimit.ToString(),
                        .TextDropdown = "Stop Same Limit",
                        .Tag = PriceType.StopSameLimit,
                        .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), "Stop Same Limit"),
                        .ImageResource = PngResource.StopSameLimit64_black,
                        .DynamicImageMode = DynamicImageMode.StretchFit
                    }
                    ' Add in turns
                    If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.SSL) = ScreenOrderType.SSL Then
                        poDropDownItem.Width = 24
                        nWidth += 24
                        poDropDownItem.ParentListName = PriceType.StopSameLimit.ToString()
                        loDDItemWithinWidthList.Add(poDropDownItem)
                    Else
                        poDropDownItem.Width = 24
                        poDropDownItem.ParentListName = "TheRest"
                        loDDItemOutsideWidthList.Add(poDropDownItem)
                    End If

                End If


                ' Market and Market If Touched require both OrderType.Default support and a
                ' non-index contract.
                If (moConfig.Market.IsOrderTypeSupported(OrderType.Default)) Then

                    If (moConfig.Market.Contract.ContractType <> ContractType.Index) Then

                        ' Market'
                        poDropDownItem = New DropDownItem() With {
                            .Name = PriceType.Market.ToString(),
                            .TextDropdown = "Market",
                            .Tag = PriceType.Market,
                            .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), "Market"),
                            .ImageResource = PngResource.MarketOrder_ICON_64_black,
                            .DynamicImageMode = DynamicImageMode.StretchFit
                        }
                        ' Add in turns
                        If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.Market) = ScreenOrderType.Market Then
                            poDropDownItem.Width = 24
                            nWidth += 24
                            poDropDownItem.ParentListName = PriceType.Market.ToString()
                            loDDItemWithinWidthList.Add(poDropDownItem)
                        Else
                            poDropDownItem.Width = 24
                            poDropDownItem.ParentListName = "TheRest"
                            loDDItemOutsideWidthList.Add(poDropDownItem)
                        End If

                        'Market If Touched'
                        poDropDownItem = New DropDownItem() With {
                            .Name = PriceType.MarketIfTouched.ToString(),
                            .TextDropdown = "Market If Touched",
                            .Tag = PriceType.MarketIfTouched,
                            .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), "Market If Touched"),
                            .ImageResource = PngResource.MIT64_black,
                            .DynamicImageMode = DynamicImageMode.StretchFit
                        }
                        ' Add in turns
                        If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.MIT) = ScreenOrderType.MIT Then
                            poDropDownItem.Width = 24
                            nWidth += 24
                            poDropDownItem.ParentListName = PriceType.MarketIfTouched.ToString()
                            loDDItemWithinWidthList.Add(poDropDownItem)
                        Else
                            poDropDownItem.Width = 24
                            poDropDownItem.ParentListName = "TheRest"
                            loDDItemOutsideWidthList.Add(poDropDownItem)
                        End If
                    End If


                End If

                ' (This will show on spreads too)
                If (moConfig.Market.ContractType <> ContractType.Future) AndAlso (moConfig.Market.ContractType <> ContractType.Option) AndAlso (moConfig.Market.ContractType <> ContractType.Stock) Then
                    ' Hit'
                    poDropDownItem = New DropDownItem() With {
                        .Name = PriceType.Hit.ToString(),
                        .TextDropdown = "Hit",
                        .Tag = PriceType.Hit,
                        .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), PriceType.Hit.ToString),
                        .ImageResource = PngResource.HitBack64_black,
                        .DynamicImageMode = DynamicImageMode.StretchFit
                    }
                    ' This block uses Market.ContractType, not Contract.ContractType, and excludes
                    ' Future, Option and Stock. Hit is then featured or grouped by its
                    ' ScreenOrderType bit.
                    If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.Hit) = ScreenOrderType.Hit Then
                        poDropDownItem.Width = 24
                        nWidth += 24
                        poDropDownItem.ParentListName = PriceType.Hit.ToString()
                        loDDItemWithinWidthList.Add(poDropDownItem)
                    Else
                        poDropDownItem.Width = 24
                        poDropDownItem.ParentListName = "TheRest"
                        loDDItemOutsideWidthList.Add(poDropDownItem)
                    End If

                    ' Join also requires the contract not to be an Index, on top of the outer
                    ' market-type check.
                    If (moConfig.Market.Contract.ContractType <> ContractType.Index) Then

                        ' Join'
                        poDropDownItem = New DropDownItem() With {
                            .Name = PriceType.Join.ToString(),
                            .TextDropdown = "Join",
                            .Tag = PriceType.Join,
                            .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), PriceType.Join.ToString),
                            .ImageResource = PngResource.JoinBack64_black,
                            .DynamicImageMode = DynamicImageMode.StretchFit
                        }
                        If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.Join) = ScreenOrderType.Join Then
                            poDropDownItem.Width = 24
                            nWidth += 24
                            poDropDownItem.ParentListName = PriceType.Join.ToString()
                            loDDItemWithinWidthList.Add(poDropDownItem)
                        Else
                            poDropDownItem.Width = 24
                            poDropDownItem.ParentListName = "TheRest"
                            loDDItemOutsideWidthList.Add(poDropDownItem)
                        End If
                    End If

                End If

                ' RFQ depends only on OrderType.RFQ support, with no contract-type check.
                If (moConfig.Market.IsOrderTypeSupported(OrderType.RFQ)) Then
                    ' RFQ'
                    poDropDownItem = New DropDownItem() With {
                        .Name = PriceType.RFQ.ToString(),
                        .TextDropdown = "RFQ",
                        .Tag = PriceType.RFQ,
                        .ToolTip = ResourceManager.GetResourceString(GetType(PriceType), PriceType.RFQ.ToString),
                        .ImageResource = PngResource.RFQ_black_64x64,
                        .DynamicImageMode = DynamicImageMode.StretchFit
                    }
                    If (GlobalCore.Settings.ContractSettings.ScreenOrderType And ScreenOrderType.RFQ) = ScreenOrderType.RFQ Then
                        poDropDownItem.Width = 24
                        nWidth += 24
                        poDropDownItem.ParentListName = PriceType.RFQ.ToString()
                        loDDItemWithinWidthList.Add(poDropDownItem)
                    Else
                        poDropDownItem.Width = 24
                        poDropDownItem.ParentListName = "TheRest"
                        loDDItemOutsideWidthList.Add(poDropDownItem)
                    End If
                End If

                ' Add our various tabs.
                For n As Integer = 0 To loDDItemOutsideWidthList.Count - 1
                    ' Appending the grouped items after the featured ones puts the featured tabs
                    ' first in the strip.
                    loDDItemWithinWidthList.Add(loDDItemOutsideWidthList(n))
                Next n

                ' Now set the tabs.
                ddOrderTypes.SetTabs(loDDItemWithinWidthList)

                ' The selection is reset after rebuilding. UpdateOrderToolbarDisplay later selects
                ' the configured price type by name.
                ddOrderTypes.SelectFirstItem(False)

            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try


    End Sub

    ''' <summary>
    ''' The list holds Auto OCO (ASO) first, only when the market's VPT is Nothing, then OCO, so it
    ''' has one or two items. Unlike the price-type list, it is cleared only when a market exists.
    ''' </summary>
    Private Sub CreateOCOList()


        If moConfig IsNot Nothing AndAlso moConfig.Market IsNot Nothing Then
            ' Clear list.
            ddcbOCOs.Clear()

            If moConfig.Market.VPT Is Nothing Then
                ' Auto OCOs
                Dim poDropDownItem As New DropDownItem() With {
                    .Name = OrderLink.ASO.ToString(),
                    .TextDropdown = "Auto OCO",
                    .Tag = OrderLink.ASO,
                    .ToolTip = ResourceManager.GetResourceString(GetType(OrderLink), "Automatic Order Cancels Order"),
                    .ImageResource = PngResource.OCOAutoBack64_black,
                    .DynamicImageMode = DynamicImageMode.StretchFit
                }

                poDropDownItem.Width = 24
                ddcbOCOs.Add(poDropDownItem)
            End If

            ' OCO
            Dim poDropDownItem2 As New DropDownItem() With {
                .Name = OrderLink.OCO.ToString(),
                .TextDropdown = "OCO",
                .Tag = OrderLink.OCO
            }
            poDropDownItem2.Width = 24
            poDropDownItem2.ToolTip = ResourceManager.GetResourceString(GetType(OrderLink), "Order Cancels Order")
            poDropDownItem2.ImageResource = PngResource.OCOBack64_black
            poDropDownItem2.DynamicImageMode = DynamicImageMode.StretchFit
            ddcbOCOs.Add(poDropDownItem2)

            ' As with the other lists, the selection is reset here and the configured OrderLink is
            ' applied during the next display sync.
            ddcbOCOs.SelectFirstItem(False)

        End If
    End Sub

    ''' <summary>
    ''' "Activation", and "MarketOnClose" when the contract has a TradingSchedule, are added only
    ''' when QueueOrdersOnly is off. "Queued" depends on the user's InRoleQueueOrders role. So the
    ''' list can end up empty, and its Names are the keys the activation handler and the display
    ''' sync use.
    ''' </summary>
    Private Sub CreateActivationList()


        If moConfig IsNot Nothing AndAlso moConfig.Market IsNot Nothing Then
            ddcbActivation.Clear()

            Dim loDropDownItem As DropDownItem

            If Not moConfig.QueueOrdersOnly Then
                ' Activation
                loDropDownItem = New DropDownItem() With {
                    .Name = "Activation",
                    .TextDropdown = "Activation Orders",
                    .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Activation Orders"),
                    .ImageResource = PngResource.ClockLeftGreen64,
                    .DynamicImageMode = DynamicImageMode.StretchFit
                }
                loDropDownItem.Width = 24
                ddcbActivation.Add(loDropDownItem)


                ' Market On Close
                If moConfig.Market.Contract IsNot Nothing AndAlso moConfig.Market.Contract.TradingSchedule IsNot Nothing Then
                    loDropDownItem = New DropDownItem() With {
                        .Name = "MarketOnClose",
                        .TextDropdown = "Market On Close",
                        .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Market On Close"),
                        .ImageResource = PngResource.MarketClosedDollar_64x64_black,
                        .DynamicImageMode = DynamicImageMode.StretchFit
                    }
                    loDropDownItem.Width = 24
                    ddcbActivation.Add(loDropDownItem)
                End If
            End If

            ' Queue Orders.
            If GlobalCore IsNot Nothing AndAlso GlobalCore.Host.UserData.InRoleQueueOrders Then
                ' Queued is the only item available when QueueOrdersOnly is set, provided the user
                ' holds the role.
                loDropDownItem = New DropDownItem() With {
                    .Name = "Queued",
                    .TextDropdown = "Queue Orders",
                    .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Queue Orders"),
                    .ImageResource = PngResource.ClockLeftPurple64,
                    .DynamicImageMode = DynamicImageMode.StretchFit
                }
                loDropDownItem.Width = 24
                ddcbActivation.Add(loDropDownItem)
            End If

            ddcbActivation.SelectFirstItem(False)

        End If
    End Sub

#End Region

#Region " Control Events "
    ' Handles the font change of the control.
    Private Sub OrderParameterButtons_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
        ' Sizes here are fixed pixel values, so a font change re-applies the same layout rather
        ' than scaling it.
        UpdateOrderToolbarSizes()
    End Sub

    Private Sub bbEditOrderParameters_Click(sender As Object, e As EventArgs) Handles bbEditOrderParameters.Click
        DisplayOrderParameterPopup()
    End Sub

    ''' <summary>
    ''' Opens a new popup bound to the same moConfig, with its config grid groups expanded. Edits
    ''' made there can reach this toolbar through ConfigurationChanged. Holding Shift anchors the
    ''' popup to the edit button. Otherwise it is anchored to the whole control and shifted by the
    ''' popup's own GetDisplayOffset. The method is public, so callers can open the popup even when
    ''' the edit button is hidden.
    ''' </summary>
    Public Sub DisplayOrderParameterPopup()
        Try
            Dim oParamEditor As New Properties.frmOrderParameterPopup(moConfig)
            oParamEditor.grdConfigEditor.GridControl.GroupCollapseMode = T4Grid.GroupCollapseMode.Expanded
            Dim loLoc As Point
            If Control.ModifierKeys = Keys.Shift Then
                loLoc = APIPlus.Util.GetPopupDesktopLocation2(Me.bbEditOrderParameters, oParamEditor)
            Else
                loLoc = APIPlus.Util.GetPopupDesktopLocation2(Me, oParamEditor)
                loLoc.Offset(oParamEditor.GetDisplayOffset())
            End If
            T4Grid.Util.PopupHelper.ShowPopup(Me.ParentForm, oParamEditor, loLoc)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' The bottom-right corner of the alert button, in this control's client coordinates.
    ''' </summary>
    Public ReadOnly Property BottomRight As Point
        Get
            Return New Point(bcbAlert.Right, bcbAlert.Bottom)
        End Get
    End Property


End Class
