' Drives the pad's order-type switches: the price type, trail, GTC, max show, alert, order link
' (OCO or Auto OCO), and the activation, market-on-close and queue switch. The switch handlers
' pass their choice to SetOrderType. SetOrderType fits the request to what the contract's market
' supports and settles conflicts between switches. It then syncs checkboxes, dropdowns and side
' bars and raises OrderLinkChanged, PriceTypeChanged and ActivationChanged for the parts it
' flagged as changed. State lives in shared fields such as mePriceType, meOrderlink, moActivation
' and moMOC, and mblnSettingOrderType blocks nested calls while SetOrderType toggles controls
' whose own handlers would call it again. Resizing is deferred: SetMinSize only flags a timer,
' whose tick applies MinWidth and MinHeight, and both skip children tagged "Hide".
Imports System.ComponentModel
Imports System.Configuration
Imports T4.Common
Imports DALLEDEX.APIPlus
Imports T4.Definitions
Imports T4.OrderUtils47
Imports T4.Screen.Data

Partial Public Class VolumeButtons
    Inherits ctlCoreBase
    Implements ISettings

#Region "Activation"

    ''' <summary>
    ''' Reacts to the activation dropdown switch. Unchecking returns to a plain activation and
    ''' disables any market on close. Checking with an item opens the matching popup or switches to
    ''' queue mode. The three item names compared here are the names CreateActivationList gives its
    ''' items. Whichever branch runs, the result is pushed through SetOrderType so the other
    ''' switches, bars and the activation text follow it.
    ''' </summary>
    Private Sub ddcbActivation_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbActivation.CheckedChanged
        ' Ignored until the control is loaded; every branch below builds activations from
        ' moContractPosition.Market.
        If Not IsLoaded Then
            Exit Sub
        End If
        If Not ddcbActivation.Checked Then
            moActivation = New Activation(moContractPosition.Market)
            If moMOC IsNot Nothing Then
                moMOC.Enabled = False
            End If
        Else
            ' A plain activation excludes market on close, so the MOC is disabled before the popup
            ' opens.
            If poDropDownItem.Name = "Activation" Then
                If moMOC IsNot Nothing Then
                    moMOC.Enabled = False
                End If
                ' A queued activation is swapped for a plain one, so the popup starts from a
                ' normal activation rather than the queue state.
                If Activation.Type = ActivationType.Queue Then
                    moActivation = New Activation(moContractPosition.Market)
                End If
                mfrmActivation = New frmActivation
                ' The popup is placed just below the dropdown, converted to screen coordinates,
                ' then adjusted by GetBestDisplayLocation for the popup's size.
                Dim loSetPoint As Point = pnlOrderSwitches.PointToScreen(New Point(ddcbActivation.Location.X, ddcbActivation.Location.Y + ddcbActivation.Height))
                loSetPoint = modGlobal.GetBestDisplayLocation(loSetPoint, mfrmActivation.Size, ddcbActivation.DisplayRectangle)
                mfrmActivation.Display(
                    Me.ParentForm,
                    loSetPoint,
                    moContractPosition.Market,
                    Activation,
                    False
                )
            ElseIf poDropDownItem.Name = "MarketOnClose" Then
                ' Market on close excludes an activation, so the activation is cleared before the
                ' MOC popup edits moMOC.
                moActivation = New Activation(moContractPosition.Market)
                mfrmMOC = New frmMOC
                Dim loSetPoint As Point = pnlOrderSwitches.PointToScreen(New Point(ddcbActivation.Location.X, ddcbActivation.Location.Y + ddcbActivation.Height))
                loSetPoint = modGlobal.GetBestDisplayLocation(loSetPoint, mfrmMOC.Size, ddcbActivation.DisplayRectangle)
                mfrmMOC.Display(
                    Me.ParentForm,
                    loSetPoint,
                    moContractPosition.Market,
                    moMOC
                )
            ElseIf poDropDownItem.Name = "QueueOrders" Then
                If moMOC IsNot Nothing Then
                    moMOC.Enabled = False
                End If
                ' Queue mode uses a queue activation with QueueSubmit off; SetOrderType then drops
                ' any order link because of the queue type.
                moActivation = New Activation(moContractPosition.Market, ActivationType.Queue)
                moActivation.QueueSubmit = False
            End If
        End If

        ' Passes the current checkbox states with the new activation and MOC; SetOrderType decides
        ' what is allowed and may clear conflicting choices such as an OCO link.
        SetOrderType(
            mePriceType,
            bcbTrail.Checked,
            meOrderlink,
            bcbGTC.Checked,
            moActivation,
            bcbMX.Checked,
            moMOC,
            bcbAlert.Checked
        )
    End Sub

#End Region

#Region "Misc event handlers"

    ''' <summary>
    ''' Only raises FlattenPosition for the owner of this pad to act on; no state changes here.
    ''' </summary>
    Private Sub bbFlatten_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent FlattenPosition()
    End Sub

    ''' <summary>
    ''' A price type item carries its PriceType in Tag. When the item's parent is checked, that type
    ''' is applied; otherwise the pad falls back to Market. Errors go to the trace instead of
    ''' propagating into the dropdown control.
    ''' </summary>
    Private Sub ddOrderTypes_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddOrderTypes.CheckedChanged
        Try
            If poDropDownItem Is Nothing Then
                Exit Sub
            End If

            If poDropDownItem.ParentChecked Then
                Dim typeNew As PriceType = CType(poDropDownItem.Tag, PriceType)

                SetOrderType(
                    typeNew,
                    bcbTrail.Checked,
                    meOrderlink,
                    bcbGTC.Checked,
                    moActivation,
                    bcbMX.Checked,
                    moMOC,
                    bcbAlert.Checked
                )
            Else
                SetOrderType(
                    PriceType.Market,
                    bcbTrail.Checked,
                    meOrderlink,
                    bcbGTC.Checked,
                    moActivation,
                    bcbMX.Checked,
                    moMOC,
                    bcbAlert.Checked
                )
            End If
        Catch ex As Exception
            Trace.WriteLine("VolumeButtons::ddOrderTypes_CheckedChanged Error: " & ex.ToString(), "Error")
        End Try
    End Sub

#End Region

#Region "SizeChanged Events"

    ''' <summary>
    ''' The bars report a new suggested size; SetMinSize only schedules a recalculation, so several
    ''' bars changing at once cost one resize.
    ''' </summary>
    Private Sub OCOBar_SuggestedSizeChanged()
        SetMinSize()
    End Sub

    ''' <summary>
    ''' After an OCO submission the volume is reset to the AutoVolume setting, while -1 leaves it
    ''' alone. Example: AutoVolume 5 sets the current volume box to 5.
    ''' </summary>
    Private Sub OCOBar_OrderSubmitted()
        If modMain.GlobalCore.Settings.ContractSettings.AutoVolume <> -1 Then
            SetCurrentVolume(modMain.GlobalCore.Settings.ContractSettings.AutoVolume)
        End If
    End Sub

    Private Sub AutoOCOBar_SuggestedSizeChanged()
        SetMinSize()
    End Sub

    Private Sub StopLimitBar_SuggestedSizeChanged()
        SetMinSize()
    End Sub

    Private Sub MaxShowBar_SuggestedSizeChanged() Handles MaxShowBar.SuggestedSizeChanged
        SetMinSize()
    End Sub

#End Region

#Region "Order Bar Events"

    ''' <summary>
    ''' Answers the OCO bar's volume request through the ByRef argument, using whichever side's box,
    ''' left or right, is current.
    ''' </summary>
    Private Sub OCOBar_CheckVolume(ByRef piVolume As Integer)

        If meCurrentVolume = CurrentVolumeType.RIGHT Then
            piVolume = CType(numRightVolume.Value.Value, Int32)
        Else
            piVolume = CType(numLeftVolume.Value.Value, Int32)
        End If

    End Sub

#End Region

#Region "Activation And MOC Form"
    ''' <summary>
    ''' Popup edits arrive through the Activation and MOC properties rather than through the fields
    ''' directly.
    ''' </summary>
    Private Sub mfrmActivation_ActivationChanged(ByVal poActivation As DALLEDEX.APIPlus.Activation) Handles mfrmActivation.ActivationChanged
        Activation = poActivation
    End Sub

    Private Sub mfrmMOC_MOCChanged(ByVal poMOC As MarketOnClose) Handles mfrmMOC.MOCChanged
        MOC = poMOC
    End Sub

    ''' <summary>
    ''' The activation switch was checked to open the popup: once it closes without an activation
    ''' or a market on close (Cancel, None; the MOC popup's Cancel only disables the pad's MOC), the
    ''' switch is unchecked, which clears both.
    ''' </summary>
    Private Sub Popup_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles mfrmActivation.Closed, mfrmMOC.Closed
        If ddcbActivation.Checked AndAlso Not IsActivation(moActivation.Type) AndAlso Not (moMOC IsNot Nothing AndAlso moMOC.Enabled) Then
            ddcbActivation.Checked = False
        End If
    End Sub
#End Region

#Region "Control Click Events"

    Private Sub pnlRightClick_Click(ByVal sender As Object, ByVal e As EventArgs)
        SetMinSize()
    End Sub

    Private Sub bbPull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbPull.Click
        RaiseEvent PullOrders()
    End Sub

#End Region

#Region "Size Functions"

    ''' <summary>
    ''' Returns the Left of the ancestor of poControl that sits directly in poParentContainer,
    ''' climbing Parent links recursively; offsets are not summed. Example: a button inside a panel
    ''' that sits in the container gives the panel's Left. When either argument is null, or the
    ''' chain ends without reaching the container, no Return runs and the Integer default 0 comes
    ''' back; a traced exception also gives 0.
    ''' </summary>
    Private Function GetLocationX(
        ByVal poParentContainer As ContainerControl,
        ByVal poControl As Control
    ) As Integer

        Try
            If poParentContainer IsNot Nothing AndAlso poControl IsNot Nothing Then
                If poControl.Parent Is poParentContainer Then
                    Return poControl.Left
                Else
                    Return GetLocationX(poParentContainer, poControl.Parent)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Width is the widest visible content of the switches panel. It is widened by the parameters
    ''' panel when an order link is set, and by the left bar panel for stop limit or max show, and
    ''' then the pull panel is added. Example: switches 200, OCO params 250, pull 30 gives 280; the
    ''' left click panel and DEF_MINWIDTH can only raise that, and side padding is added last. On an
    ''' exception this returns 0.
    ''' </summary>
    Public Function MinWidth() As Integer
        Try
            Dim intWidth As Integer

            intWidth = WidthPanelControls(pnlOrderSwitches)

            If Orderlink <> OrderLink.None Then
                intWidth = Math.Max(intWidth, WidthPanelControls(pnlOrderTypeParams))
            End If

            If PriceType = PriceType.StopLimit OrElse bcbMX.Checked Then
                intWidth = Math.Max(intWidth, WidthPanelControls(pnlLeftBars))
            End If

            If numLeftVolume.Tag Is Nothing Then
                numLeftVolume.Tag = True
            End If

            ' The pull panel's width is added on top rather than compared, so it always extends
            ' the width.
            intWidth += pnlPull.Width


            intWidth = Math.Max(intWidth, WidthPanelControls(pnlLeftClick))

            ' DEF_MINWIDTH acts as a floor, so a pad with narrow panels keeps at least that width.
            intWidth = Math.Max(intWidth, DEF_MINWIDTH)

            Return intWidth + Me.DockPadding.Right + Me.DockPadding.Left

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Measures how far right the visible children reach: the largest Right among children with a
    ''' positive width whose Tag is not "Hide". Hide() alone leaves a child's Width unchanged, so
    ''' the "Hide" Tag that SetOrderType sets along with Hide() is what keeps hidden bars out. A
    ''' null or empty panel gives 0, as does an exception.
    ''' </summary>
    Public Function WidthPanelControls(ByVal poPanel As Panel) As Integer
        Try
            Dim intWidth As Integer

            If poPanel IsNot Nothing AndAlso poPanel.Controls.Count > 0 Then
                For Each child As Control In poPanel.Controls

                    If child.Width > 0 AndAlso
                        (
                            child.Tag Is Nothing OrElse
                            child.Tag.ToString <> "Hide"
                        ) Then
                        intWidth = Math.Max(intWidth, child.Right)
                    End If

                Next
            End If

            Return intWidth

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Height is the bottom of the switches panel, raised to the tallest visible parameter bar,
    ''' plus the activation panel, the alert bar and bottom padding. Example: switches bottom 30; StopLimitBar
    ''' Top 0 with min height 60, params panel Top 30 and padding 2 + 2 give 94; an activation
    ''' panel of 20 and bottom padding 3 give 117. On an exception this returns 0.
    ''' </summary>
    Public Function MinHeight() As Integer
        Try
            Dim intHeight As Integer

            'Add header panel
            intHeight += pnlOrderSwitches.Bottom
            ' With order type templates on, no parameter bar is shown, so only the switches,
            ' activation and alert panels count.
            If Not bcbOrderTypeTemplates.Checked Then
                'Stop limit
                If mePriceType = PriceType.StopLimit Then
                    intHeight = Math.Max(intHeight,
                        Me.StopLimitBar.Top + Me.StopLimitBar.MinSize.Height + pnlOrderTypeParams.Top + pnlOrderTypeParams.DockPadding.Top + pnlOrderTypeParams.DockPadding.Bottom
                        )
                End If

                'Max show
                If bcbMX.Checked Then
                    intHeight = Math.Max(intHeight,
                        Me.MaxShowBar.Top + Me.MaxShowBar.MinSize.Height + pnlOrderTypeParams.Top + pnlOrderTypeParams.DockPadding.Top + pnlOrderTypeParams.DockPadding.Bottom
                        )
                End If

                ' AutoOCO and AutoLiq share the Auto OCO bar and measure the same bar; no link
                ' adds nothing.
                Select Case meOrderlink
                    Case OrderLink.OrderCancelsOrder
                        intHeight = Math.Max(intHeight,
                            Me.OCOBar.Top + Me.OCOBar.MinHeight + pnlOrderTypeParams.Top + pnlOrderTypeParams.DockPadding.Top + pnlOrderTypeParams.DockPadding.Bottom
                            )
                    Case OrderLink.AutoOCO, OrderLink.AutoLiq
                        intHeight = Math.Max(intHeight,
                            Me.AutoOCOBar.Top + Me.AutoOCOBar.MinSize.Height + pnlOrderTypeParams.Top + pnlOrderTypeParams.DockPadding.Top + pnlOrderTypeParams.DockPadding.Bottom
                        )
                End Select
            End If

            ' DisplayActivation collapses this panel to 0 when there is no text, so it adds height
            ' only while a summary is shown.
            intHeight += pnlActivation.Height
            ' The alert bar (Alert on) docks below the switches too.
            If bcbAlert.Checked Then intHeight += pnlAlert.Height
            Return intHeight + Me.DockPadding.Bottom

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

#End Region

#Region "Reset"

    ''' <summary>
    ''' Puts the pad back to a market order with no link and a fresh activation and market on close.
    ''' Trail, GTC, max show and the alert survive unless the ResetOrderType setting or force asks
    ''' for a full reset. Because mePriceType and meOrderlink are set before SetOrderType runs, that
    ''' call sees no price type change and raises no PriceTypeChanged for it.
    ''' </summary>
    Public Sub Reset(Optional force As Boolean = False)
        Try
            If IsLoaded Then
                mePriceType = PriceType.Market
                meOrderlink = OrderLink.None
                Activation = New Activation(moContractPosition.Market)
                MOC = New MarketOnClose()
                ' Unchecking runs ddcbActivation_CheckedChanged, which resets the activation,
                ' disables the MOC and calls SetOrderType itself before the call below.
                If ddcbActivation.Checked Then
                    ddcbActivation.Checked = False
                End If
                ' Preserve Alert Checkbox state by default
                ' Related to Issue# TT-4593 Reset button Clears the check box "Alert when price reaches this level"

                Dim preservAlertState As Boolean
                preservAlertState = bcbAlert.Checked
                ' A full reset drops the stored trail, GTC and max show flags and also unchecks
                ' the alert.
                If (modMain.GlobalCore.Settings.ContractSettings.ResetOrderType Or force) Then
                    mblnIsTrail = False
                    mblnIsGTC = False
                    mblnIsMaxShow = False
                    preservAlertState = False
                End If
                SetOrderType(
                        PriceType.Market,
                        IsTrail,
                        OrderLink.None,
                        IsGTC,
                        Activation,
                        IsMaxShow,
                        MOC,
                        preservAlertState
                    )
                UpdateOrderToolbarDisplay("", False)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Order Types"

    <Browsable(False)>
    Public Property HideOrderTypes() As Boolean
        Get
            Return mblnHideOrderTypes
        End Get
        Set(ByVal pblnHideOrder As Boolean)
            ' Setting the same value does nothing; a real change resets the pad to a market order
            ' and refreshes the toolbar.
            If mblnHideOrderTypes = pblnHideOrder Then
                Exit Property
            End If
            mblnHideOrderTypes = pblnHideOrder
            Reset(False)
            UpdateOrderToolbarDisplay("", False)
        End Set
    End Property

    ''' <summary>
    ''' Central state change for the pad. It takes the requested price type, flags, link, activation
    ''' and MOC and adjusts them to the market and to each other. It stores them in the fields,
    ''' updates checkboxes, dropdown selections, bars and enabled states, and raises the change
    ''' events last. Handlers fired by control changes here may call back in; the
    ''' mblnSettingOrderType guard makes those nested calls return at once, so the outer call's
    ''' values stand.
    ''' </summary>
    Public Sub SetOrderType(
        ByVal pePriceType As PriceType,
        ByVal pblnIsTrail As Boolean,
        ByVal peOrderlink As OrderLink,
        ByVal pblnIsGTC As Boolean,
        ByVal poActivation As Activation,
        ByVal pblnIsMaxShow As Boolean,
        ByVal poMOC As MarketOnClose,
        ByVal pblnIsAlert As Boolean
    )
        Dim blnAllowOCO As Boolean
        Dim blnAllowTrail As Boolean
        Dim blnAllowActivation As Boolean
        Dim blnAllowGTC As Boolean
        Dim blnAllowOrderType As Boolean
        Dim blnAllowMX As Boolean
        Dim blnAllowAlert As Boolean
        Dim blnSideBar As Boolean
        Dim blnOrderLinkChanged As Boolean
        Dim blnPriceTypeChanged As Boolean
        Dim blnActivationChanged As Boolean
        Dim blnContractChanged As Boolean

        Try
            ' Nothing happens before load or while a call is already in progress.
            If IsLoaded AndAlso Not mblnSettingOrderType Then

                'Set default states
                blnAllowOCO = True
                blnAllowTrail = True
                blnAllowActivation = True
                blnAllowGTC = True
                blnAllowOrderType = True
                blnAllowMX = True
                blnSideBar = False
                blnAllowAlert = True

                ' blnContractChanged records that this call took the guard, so Finally releases
                ' the guard only for the call that set it, even after an exception.
                mblnSettingOrderType = True
                blnContractChanged = True

                ' An unsupported PriceThreshold or Limit request keeps the current price type
                ' instead of switching.
                If pePriceType = PriceType.PriceThreshold AndAlso Not moContractPosition.Market.IsOrderTypeSupported(OrderType.PriceThreshold) Then
                    pePriceType = mePriceType
                End If
                If pePriceType = PriceType.Limit AndAlso Not moContractPosition.Market.IsOrderTypeSupported(OrderType.Limit) Then
                    pePriceType = mePriceType
                End If

                'TT-4633: Set order type to GTC, if GTC is active in mode to be set

                If pblnIsGTC AndAlso Not moContractPosition.Market.IsOrderTypeSupported(OrderType.GoodTillCanceled) Then
                    ' GTC requested where the market lacks GTC falls back to a day order.
                    pblnIsGTC = False
                ElseIf pblnIsGTC = False AndAlso Not moContractPosition.Market.IsOrderTypeSupported(OrderType.DayOnly) Then
                    ' A day order requested where the market lacks DayOnly becomes GTC, so a
                    ' GTC-only market still gets a time in force it accepts.
                    pblnIsGTC = True
                End If

                If pblnIsMaxShow AndAlso Not moContractPosition.Market.IsOrderTypeSupported(OrderType.MaximumShow) Then
                    pblnIsMaxShow = False
                End If

                'Set price type

                'pblnIsAlert defaults true
                If bcbAlert.Checked <> pblnIsAlert Then
                    ' The alert checkbox is written only on a difference, so an unchanged box is
                    ' not set again.
                    bcbAlert.Checked = pblnIsAlert
                End If

                ' A null MOC is replaced here, so moMOC is not null for the rest of the method.
                If poMOC Is Nothing Then
                    moMOC = New MarketOnClose
                Else
                    moMOC = poMOC
                End If

                ' An alert overrides everything: a plain market order with no trail, link, GTC,
                ' activation or max show, and every switch except Alert disabled. Alert is tested
                ' first, so it wins over an enabled MOC.
                If pblnIsAlert Then
                    pePriceType = PriceType.Market
                    pblnIsTrail = False
                    peOrderlink = OrderLink.None
                    pblnIsGTC = False
                    poActivation = Nothing
                    pblnIsMaxShow = False
                    blnAllowOCO = False
                    blnAllowTrail = False
                    blnAllowActivation = False
                    blnAllowGTC = False
                    blnAllowOrderType = False
                    blnAllowMX = False
                    blnAllowAlert = True
                ElseIf moMOC IsNot Nothing AndAlso moMOC.Enabled Then
                    pePriceType = PriceType.Market
                    pblnIsTrail = False
                    peOrderlink = OrderLink.None
                    pblnIsGTC = False
                    poActivation = Nothing
                    pblnIsMaxShow = False
                    blnAllowOCO = False
                    blnAllowTrail = False
                    blnAllowActivation = True
                    blnAllowGTC = False
                    blnAllowOrderType = False
                    blnAllowMX = False
                    blnAllowAlert = False

                End If


                ' Only a real change sets the flag that raises PriceTypeChanged at the end.
                If mePriceType <> pePriceType Then

                    blnPriceTypeChanged = True
                    mePriceType = pePriceType

                End If

                'Trail is not allowed for queue orders
                If moContractPosition.Contract.ContractType <> ContractType.Spreadsheet AndAlso
                   moContractPosition.Market.VPT Is Nothing Then
                    ' Trail is kept only for non-spreadsheet contracts on markets with no VPT;
                    ' otherwise it is cleared whatever was asked.
                    mblnIsTrail = pblnIsTrail
                Else
                    mblnIsTrail = False
                End If

                'GTC not allowed for Option
                If moContractPosition.Market.IsOrderTypeSupported(OrderType.GoodTillCanceled) Then
                    ' Stores the GTC choice only where GTC is supported, after the alert and MOC
                    ' overrides above have applied.
                    mblnIsGTC = pblnIsGTC
                Else
                    mblnIsGTC = False
                End If

                'Setting Max Show
                If moContractPosition.Market.IsOrderTypeSupported(OrderType.MaximumShow) Then
                    mblnIsMaxShow = pblnIsMaxShow
                Else
                    mblnIsMaxShow = False
                End If

                'Queue orders can't be scheduled
                'Cannot assign an activation type to a queued order
                Dim TempActivation As Activation
                ' Picks the activation to apply. A spreadsheet contract or a null request, as
                ' after the alert or MOC overrides, gets a fresh one: a queue activation with
                ' QueueSubmit off in queue-only mode, a plain one otherwise.
                If moContractPosition.Contract.ContractType = ContractType.Spreadsheet OrElse poActivation Is Nothing Then

                    If mblnQueueOrdersOnly Then
                        TempActivation = New Activation(moContractPosition.Market, ActivationType.Queue)
                        TempActivation.QueueSubmit = False
                    Else
                        TempActivation = New Activation(moContractPosition.Market)
                    End If

                ElseIf mblnQueueOrdersOnly Then

                    ' In queue-only mode any other activation is replaced by a queue one; an
                    ' existing queue activation is kept as given.
                    If poActivation.Type <> ActivationType.Queue Then
                        TempActivation = New Activation(moContractPosition.Market, ActivationType.Queue)
                        TempActivation.QueueSubmit = False
                    Else

                        TempActivation = poActivation

                    End If

                Else
                    TempActivation = poActivation
                End If

                ' Change is judged by Equals, not by reference: a new object equal to the current
                ' one is stored but does not raise ActivationChanged.
                If moActivation IsNot TempActivation Then

                    If moActivation Is Nothing OrElse Not moActivation.Equals(TempActivation) Then

                        blnActivationChanged = True

                    End If
                    moActivation = TempActivation

                End If

                'Orderlinks not allowed when Activating queue orders
                If moContractPosition.Contract.ContractType = ContractType.Spreadsheet OrElse moActivation.Type = ActivationType.Queue OrElse (poMOC IsNot Nothing AndAlso poMOC.Enabled) Then
                    ' Spreadsheet contracts, queue activations and an enabled MOC allow no link.
                    ' The link is cleared and flagged as changed even when it already was None, so
                    ' OrderLinkChanged is raised on each such call.
                    meOrderlink = OrderLink.None
                    blnOrderLinkChanged = True
                ElseIf meOrderlink <> peOrderlink Then
                    meOrderlink = peOrderlink
                    blnOrderLinkChanged = True
                End If

                'Activation cancels OCO
                If meOrderlink = OrderLink.OrderCancelsOrder AndAlso moActivation.Type <> ActivationType.None Then
                    ' OCO and an activation exclude each other, and the one set in this call wins.
                    ' A newly chosen OCO replaces the activation with a plain one and takes
                    ' precedence when both changed; a newly chosen activation drops the OCO. If
                    ' neither changed now, both stay.
                    If blnOrderLinkChanged Then
                        moActivation = New Activation(moContractPosition.Market)
                        blnActivationChanged = True
                    ElseIf blnActivationChanged Then
                        meOrderlink = OrderLink.None
                        blnOrderLinkChanged = True
                    End If
                End If


                Dim strPriceType As String
                Dim blnDisplayPriceType As Boolean

                ' The enum name doubles as the dropdown item name looked up below.
                strPriceType = mePriceType.ToString()
                blnDisplayPriceType = True

                'Change price type to Market if price type is set to: Market, Stop, or Trail
                Select Case mePriceType

                    ' These types clear the price type dropdown's selection instead of showing an
                    ' item.
                    Case PriceType.Market, PriceType.Stop, PriceType.Trail

                        If Not ddOrderTypes.DropDownItem Is Nothing Then
                            ddOrderTypes.DropDownItem.SelectItem(False)
                        End If
                        blnDisplayPriceType = False

                    Case PriceType.StopLimit
                        'Stop limit
                        blnSideBar = True

                    ' Clearing the link here does not set blnOrderLinkChanged, so no
                    ' OrderLinkChanged event follows for it; the link bars are still hidden by the
                    ' Case Else below.
                    Case Else

                        If mblnIsTrail Then
                            mblnIsTrail = False
                        End If

                        'No OCO for non stoplimit
                        'No trail for non stoplimit
                        meOrderlink = OrderLink.None
                        blnAllowOCO = False
                        blnAllowTrail = False

                End Select

                If blnDisplayPriceType Then
                    If Not ddOrderTypes.DropDownItem Is Nothing Then
                        ' Selects the matching item unless it is already current and checked, so
                        ' an existing selection is not selected again.
                        If (ddOrderTypes.DropDownItem.Name = strPriceType And Not ddOrderTypes.DropDownItem.ParentChecked) Or ddOrderTypes.DropDownItem.Name <> strPriceType Then
                            ddOrderTypes(strPriceType).SelectItem(True)
                        End If
                    End If
                End If

                'Setting Order Links here

                Select Case meOrderlink
                    ' OCO shows the OCO bar unless templates are on, hides the Auto OCO bar and
                    ' disables trail. The bar's values are reset only when the link changed in
                    ' this call.
                    Case OrderLink.OrderCancelsOrder
                        'Related to Issue #TT-4578 To set the "Trail" to disable when "OCO" option is placed

                        'Set order link
                        If (ddcbOCOs.DropDownItem.Name = OrderLink.OrderCancelsOrder.ToString() And Not ddcbOCOs.Checked) Or ddcbOCOs.DropDownItem.Name <> OrderLink.OrderCancelsOrder.ToString() Then
                            ddcbOCOs(OrderLink.OrderCancelsOrder.ToString()).SelectItem(True)
                        End If

                        'Show Volume Bar
                        If bcbOrderTypeTemplates.Checked Then
                            OCOBar.Hide()
                            OCOBar.Tag = "Hide"
                        Else
                            OCOBar.Show()
                            OCOBar.Tag = "Show"
                        End If

                        'Hide AutoOCO Bar
                        AutoOCOBar.Hide()
                        AutoOCOBar.tag = "Hide"

                        'Setting the order link to Reset to reset the values in VolumeControls
                        If blnOrderLinkChanged Then
                            OCOBar.Reset()
                        End If

                        blnAllowTrail = False

                    ' AutoOCO and AutoLiq both select the AutoOCO item, the only Auto entry
                    ' CreateOCOList adds, and share the Auto OCO bar.
                    Case OrderLink.AutoOCO, OrderLink.AutoLiq
                        'Related to Issue #TT-4578 To set the "Trail" to disable when "OCO" option is placed

                        'Set order link
                        If (ddcbOCOs.DropDownItem.Name = OrderLink.AutoOCO.ToString() And Not ddcbOCOs.Checked) Or ddcbOCOs.DropDownItem.Name <> OrderLink.AutoOCO.ToString() Then
                            ddcbOCOs(OrderLink.AutoOCO.ToString()).SelectItem(True)
                        End If

                        'Hide the volume buttons
                        'Then let functionality below show the the single or dual scaleX stop limit bar
                        If bcbOrderTypeTemplates.Checked Then
                            AutoOCOBar.Hide()
                            AutoOCOBar.Tag = "Hide"
                        Else
                            AutoOCOBar.Show()
                            AutoOCOBar.Tag = "Show"
                        End If

                        OCOBar.Hide()
                        OCOBar.Tag = "Hide"

                        ' With a queue activation the link dropdown is disabled, and the Auto OCO
                        ' bar is hidden again while the activation switch is checked.
                        If moActivation.Type = ActivationType.Queue Then

                            blnAllowOCO = False
                            'Disable activation button for AutoOCO
                            If ddcbActivation.Checked Then
                                AutoOCOBar.Hide()
                                AutoOCOBar.Tag = "Hide"
                            End If


                        End If

                        If blnOrderLinkChanged Then
                            AutoOCOBar.Reset()
                        End If

                        blnAllowTrail = False

                    ' No link: the link switch is unchecked and both link bars are hidden.
                    Case Else

                        'Hide the links
                        If Me.ddcbOCOs.Checked Then
                            Me.ddcbOCOs.Checked = False
                        End If

                        OCOBar.Hide()
                        OCOBar.Tag = "Hide"
                        AutoOCOBar.Hide()
                        AutoOCOBar.Tag = "Hide"

                        'Not resetting volume here, as we may just be hiding / showing the links w/ pull-out button

                End Select

                'Disable activation if in Queue mode.
                'QueueMode is only true when ticketing screen is minimised.
                'Setting activation to Queue by default is done in the BrokerFrame.Main.
                If Activation.Type = ActivationType.Queue Then
                    blnAllowActivation = False
                End If

                ' Trail and GTC checkboxes are written only when they differ from the stored
                ' flags.
                If bcbTrail.Checked <> mblnIsTrail Then bcbTrail.Checked = mblnIsTrail
                If bcbGTC.Checked <> mblnIsGTC Then bcbGTC.Checked = mblnIsGTC

                ' With max show supported and templates off, the checkbox follows mblnIsMaxShow
                ' and the bar is shown or hidden to match. Without support it is unchecked and
                ' hidden. With templates on and support present the bar is left untouched,
                ' including its values.
                If moContractPosition.Market.IsOrderTypeSupported(OrderType.MaximumShow) Then
                    If Not bcbOrderTypeTemplates.Checked Then
                        If bcbMX.Checked <> mblnIsMaxShow Then bcbMX.Checked = mblnIsMaxShow
                        If bcbMX.Checked Then
                            MaxShowBar.Show()
                            MaxShowBar.Tag = "Show"
                        Else
                            MaxShowBar.Hide()
                            MaxShowBar.Tag = "Hide"
                        End If

                        MaxShowBar.Reset()
                    End If

                Else
                    If bcbMX.Checked Then bcbMX.Checked = False
                    MaxShowBar.Hide()
                    MaxShowBar.Tag = "Hide"
                    MaxShowBar.Reset()

                End If

                ' The stop limit bar shows only for StopLimit with templates off, and its values
                ' are reset on every call that gets this far.
                If blnSideBar AndAlso Not bcbOrderTypeTemplates.Checked Then
                    StopLimitBar.Show()
                    StopLimitBar.Tag = "Show"
                Else
                    StopLimitBar.Hide()
                    StopLimitBar.Tag = "Hide"
                End If

                StopLimitBar.Reset()

                ' Enabled states are likewise written only when they differ.
                If Me.ddcbOCOs.Enabled <> blnAllowOCO Then Me.ddcbOCOs.Enabled = blnAllowOCO
                If Me.bcbTrail.Enabled <> blnAllowTrail Then Me.bcbTrail.Enabled = blnAllowTrail
                If Me.bcbGTC.Enabled <> blnAllowGTC Then Me.bcbGTC.Enabled = blnAllowGTC
                If Me.ddOrderTypes.Enabled <> blnAllowOrderType Then Me.ddOrderTypes.Enabled = blnAllowOrderType
                If Me.bcbMX.Enabled <> blnAllowMX Then Me.bcbMX.Enabled = blnAllowMX
                If Me.bcbAlert.Enabled <> blnAllowAlert Then Me.bcbAlert.Enabled = blnAllowAlert
                'Disable Queue Orders Button if Queue has disabled in frmUserMessage -> Allow queueing Orders

                If mblnQueueOrdersOnly Then
                    ' Queue-only mode locks the activation switch and forces a queue activation
                    ' with QueueSubmit off and an empty MOC, provided the QueueOrders item exists.
                    ' These assignments come after change detection and do not set
                    ' blnActivationChanged.
                    Dim ditmActivation As DropDownItem = Me.ddcbActivation.Item("QueueOrders")
                    If ditmActivation IsNot Nothing Then
                        Me.ddcbActivation.Item("QueueOrders").SelectItem(False)
                        blnAllowActivation = False
                        If Me.ddcbActivation.Enabled <> blnAllowActivation Then Me.ddcbActivation.Enabled = blnAllowActivation
                        moActivation = New Activation(moContractPosition.Market, ActivationType.Queue)
                        moActivation.QueueSubmit = False
                        moMOC = New MarketOnClose()
                    End If

                Else
                    ' When the activation switch's enabled state flips, the activation and MOC are
                    ' reset to plain ones, again without setting blnActivationChanged.
                    If blnAllowActivation <> Me.ddcbActivation.Enabled Then
                        Me.ddcbActivation.Enabled = blnAllowActivation
                        moActivation = New Activation(moContractPosition.Market)
                        moMOC = New MarketOnClose()
                    End If
                End If

                ' Runs after the activation and MOC are final, so the text panel matches them.
                DisplayActivation()

                ' The left bar panel is sized to a bar's minimum width plus 3. With both stop
                ' limit and max show, the max show width is used and both are brought to front,
                ' stop limit last so it ends on top.
                If blnSideBar AndAlso bcbMX.Checked Then
                    Me.pnlLeftBars.Show()
                    Me.pnlLeftBars.Width = Me.MaxShowBar.MinSize.Width + 3
                    Me.MaxShowBar.BringToFront()
                    Me.StopLimitBar.BringToFront()
                ElseIf blnSideBar Then
                    Me.pnlLeftBars.Show()
                    Me.pnlLeftBars.Width = Me.StopLimitBar.MinSize.Width + 3

                ElseIf bcbMX.Checked Then
                    Me.pnlLeftBars.Show()
                    Me.pnlLeftBars.Width = Me.MaxShowBar.MinSize.Width + 3
                Else
                    Me.pnlLeftBars.Hide()
                End If

                ' The resize is deferred to the timer, after all bars have been shown or hidden.
                SetMinSize()

                ' Events go out last, once fields and controls agree, in the order: link, price
                ' type, activation.
                If blnOrderLinkChanged Then
                    RaiseEvent OrderLinkChanged(meOrderlink)
                End If

                If blnPriceTypeChanged Then
                    RaiseEvent PriceTypeChanged(mePriceType)
                End If

                If blnActivationChanged Then
                    RaiseEvent ActivationChanged(moActivation)
                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            If blnContractChanged AndAlso mblnSettingOrderType Then
                mblnSettingOrderType = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the activation or MOC summary in the text panel and sizes the panel to the text;
    ''' otherwise collapses it to height 0 and clears the text. An enabled MOC takes precedence over
    ''' the activation for the text, and a queue activation on its own shows nothing.
    ''' </summary>
    Private Sub DisplayActivation()
        Dim blnShowTextBox As Boolean = False
        Dim intHeight As Integer

        If IsLoaded AndAlso
            Not bcbOrderTypeTemplates.Checked AndAlso
            (
                IsActivation(moActivation.Type) OrElse
                (moMOC IsNot Nothing AndAlso moMOC.Enabled)
            ) Then
            blnShowTextBox = True
        End If

        If blnShowTextBox Then
            If moActivation.Type <> ActivationType.Queue OrElse
             (moMOC IsNot Nothing AndAlso moMOC.Enabled) Then
                Dim lstrLines As String()
                If moMOC IsNot Nothing AndAlso moMOC.Enabled Then
                    lstrLines = moMOC.DisplayValues
                Else
                    lstrLines = moActivation.ToDisplayLines.ToArray
                End If
                Me.txtActivation.Lines = lstrLines

                ttTips.SetToolTip(Me.txtActivation, Me.txtActivation.Text)
                ' Measures the text with a temporary Graphics, disposed right away, to find the
                ' height it needs.
                Dim loGraphics = Me.CreateGraphics
                Dim loSizeF As SizeF = loGraphics.MeasureString(Me.txtActivation.Text, txtActivation.Font)
                loGraphics.Dispose()
                loGraphics = Nothing
                ' Height is the measured height rounded by CInt plus 1, then 5 plus the panel's
                ' top and bottom padding. Example: 31.6 rounds to 32, giving 33; with padding 2
                ' and 2 the panel becomes 42.
                intHeight = Int(CInt(loSizeF.Height) + 1)

                intHeight += (5 + pnlActivation.DockPadding.Top + pnlActivation.DockPadding.Bottom)


                If Me.pnlActivation.Height <> intHeight Then
                    pnlActivation.Height = intHeight
                End If
            Else
                If pnlActivation.Height <> 0 Then
                    pnlActivation.Height = 0
                End If
                txtActivation.Text = ""
            End If
        Else
            If pnlActivation.Height <> 0 Then
                pnlActivation.Height = 0
            End If
            txtActivation.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Requests a resize by flagging the timer's Tag; the tick does the work, so repeated requests
    ''' between ticks collapse into one resize.
    ''' </summary>
    Private Sub SetMinSize()
        Me.moResizeTimer.Tag = True
    End Sub

    ''' <summary>
    ''' Applies a pending resize: recomputes MinHeight and MinWidth and sets both together when
    ''' either differs from the current size.
    ''' </summary>
    Private Sub moResizeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles moResizeTimer.Tick
        ' CBool of a null Tag is False, so no resize runs before the first request.
        If CBool(Me.moResizeTimer.Tag) Then
            ' The flag is cleared before measuring, so a request raised by the resize itself
            ' queues another pass instead of being lost.
            Me.moResizeTimer.Tag = False

            Try
                Dim intHeight As Integer = Me.MinHeight
                Dim intWidth As Integer = Me.MinWidth
                Dim blnResize As Boolean

                'Default Height ie. desired Min value
                If Me.Height <> intHeight Then

                    blnResize = True

                End If

                'Default width ie. desired Min value
                If Me.Width <> intWidth Then

                    blnResize = True

                End If
                If blnResize Then
                    Me.Size = New Size(intWidth, intHeight)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Sub

#End Region

#Region "OCO List"

    ''' <summary>
    ''' Rebuilds the link dropdown. Item names are the OrderLink enum names, which SetOrderType uses
    ''' to look items up, so the two must stay in step.
    ''' </summary>
    Private Sub CreateOCOList()

        If IsLoaded Then
            Me.ddcbOCOs.Clear()

            'For Order Type 'Auto OCO '- this order type is not applicable for options
            If moContractPosition.Market.VPT Is Nothing Then
                ' Auto OCO is offered only when the market has no VPT, the same VPT test that
                ' trail uses.
                Dim ditmItem As New DropDownItem()
                With ditmItem
                    .Name = OrderLink.AutoOCO.ToString
                    .TextDropdown = "Auto OCO"
                    .Tag = OrderLink.AutoOCO
                    .ToolTip = ResourceManager.GetResourceString(GetType(OrderLink), OrderLink.AutoOCO.ToString)
                    .ImageResource = 1003
                    .DynamicImageMode = DynamicImageMode.Full
                    .Width = 24
                    ddcbOCOs.Add(ditmItem)
                End With

            End If

            ' OCO is offered whenever the control is loaded.
            Dim ditmItem2 As New DropDownItem()
            With ditmItem2
                .Name = OrderLink.OrderCancelsOrder.ToString
                .TextDropdown = "OCO"
                .Tag = OrderLink.OrderCancelsOrder
                .Width = 24
                .ToolTip = ResourceManager.GetResourceString(GetType(OrderLink), OrderLink.OrderCancelsOrder.ToString)
                .ImageResource = PngResource.Fill_OCO
                .DynamicImageMode = DynamicImageMode.Full
                ddcbOCOs.Add(ditmItem2)
            End With

        End If

    End Sub

#End Region

#Region "Activation List"

    ''' <summary>
    ''' Rebuilds the activation dropdown. The names Activation, MarketOnClose and QueueOrders must
    ''' match the strings ddcbActivation_CheckedChanged and SetOrderType compare against.
    ''' </summary>
    Private Sub CreateActivationList()

        If IsLoaded Then

            Me.ddcbActivation.Clear()

            ' Queue-only mode offers neither the Activation item nor the Market On Close item.
            If Not mblnQueueOrdersOnly Then

                Dim ditmItem As New DropDownItem()

                With ditmItem
                    .Name = "Activation"
                    .TextDropdown = "Activation Orders"
                    .ToolTip = ResourceManager.GetResourceString(GetType(VolumeButtons), "Activation Orders")
                    .ImageResource = PngResource.Place_Activation
                    .DynamicImageMode = DynamicImageMode.Full
                    .Width = 24
                    Me.ddcbActivation.Add(ditmItem)
                End With

                ' Market On Close is offered only when the contract's trading schedule gives a
                ' next close time with positive Ticks, computed from the host's remote time and
                ' the market's last trading date.
                If moContractPosition IsNot Nothing AndAlso
                    moContractPosition.Contract IsNot Nothing AndAlso
                    moContractPosition.Contract.TradingSchedule IsNot Nothing AndAlso moContractPosition.Contract.TradingSchedule.GetNextClosedTime(GlobalCore.Host.RemoteTime, moContractPosition.Market.LastTradingDate).Ticks > 0 Then
                    ditmItem = New DropDownItem()

                    With ditmItem
                        .Name = "MarketOnClose"
                        .TextDropdown = "Market On Close"
                        .ToolTip = ResourceManager.GetResourceString(GetType(VolumeButtons), "Market On Close")
                        .ImageResource = PngResource.Place_MOC
                        .DynamicImageMode = DynamicImageMode.Full
                        .Width = 24
                        Me.ddcbActivation.Add(ditmItem)
                    End With

                End If

            End If

            ' Queue Orders appears only for users in the queue-orders role, whether or not
            ' queue-only mode is on.
            If GlobalCore IsNot Nothing AndAlso GlobalCore.Host.UserData.InRoleQueueOrders Then

                Dim ditmItem As New DropDownItem()

                With ditmItem
                    .Name = "QueueOrders"
                    .TextDropdown = "Queue Orders"
                    .ToolTip = ResourceManager.GetResourceString(GetType(VolumeButtons), "Queue Orders")
                    .ImageResource = PngResource.Queue_Orders
                    .DynamicImageMode = DynamicImageMode.Full
                    .Width = 24
                    Me.ddcbActivation.Add(ditmItem)
                End With
            End If


        End If

    End Sub

#End Region

End Class
