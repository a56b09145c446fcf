Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.T4Screen2.OrderTemplateManagement

''' <summary>
''' The rest of the second volume pad. Its modifiers are offered by the order parameter buttons
''' (OrderButtons) over one OrderParameterConfig: a change there is applied through SetOrderType,
''' and what SetOrderType settles (market support, alert and market-on-close rules) is written back
''' to the config. The older switch buttons stay as the state SetOrderType reads, hidden.
''' </summary>
Partial Public Class VolumeButtons2
    Implements API.Interfaces.IControl

    Private Const DEF_FONTSIZE As Integer = 8
    Private Const DEF_PriceWidth As Integer = 68
    ''' <summary>
    ''' Floor for MinWidth before the horizontal padding is added: a pad whose rows are all narrower
    ''' than this is still this wide.
    ''' </summary>
    Private Const DEF_MINWIDTH As Integer = 120

    ''' <summary>
    ''' Gives the pad its market, contract and net position; its Loaded, MarketChanged and
    ''' PositionUpdate events are attached by RegisterContractPositionEvents and removed by
    ''' DeregisterContractPositionEvents.
    ''' </summary>
    Private moContractPosition As ContractPosition
    ''' <summary>
    ''' The activation the pad submits with. It is replaced with a fresh one for each loaded market,
    ''' and every run of SetOrderType that gets past its checks stores a non-Nothing one here.
    ''' </summary>
    Private moActivation As APIPlus.Activation
    ''' <summary>
    ''' Market-on-close settings; SetOrderType stores the caller's object, or a new MarketOnClose
    ''' when it is given Nothing.
    ''' </summary>
    Private moMOC As MarketOnClose
    Private mePriceType As PriceType = PriceType.Market
    Private meOrderlink As OrderLink = OrderLink.None
    Private meCurrentVolume As CurrentVolumeType = CurrentVolumeType.LEFT
    Private moNumPickerBar As NumPickerBar2
    Private meScreenOrderType As ScreenOrderType = ScreenOrderType.All
    Private meOrderToolbar As OrderToolbarType = OrderToolbarType.Default
    Private meRightClickFixedPriceType As PriceType = PriceType.Undefined
    Private miDefaultLeftVolume As Integer = 1

    Private mblnEnableRightClickVolume As Boolean = True
    Private mblnEnableRightClickNet As Boolean = False
    Private mblnShowPull As Boolean = True
    Private mblnOCOOrdersEnabled As Boolean = True
    Private mblnTrailEnabled As Boolean = True
    Private mblnIsTrail As Boolean
    Private mblnIsGTC As Boolean
    Private mblnIsMaxShow As Boolean
    Private mblnQueueOrdersOnly As Boolean
    ''' <summary>
    ''' Guards SetOrderType against re-entry while it sets the hidden switch buttons and pushes the
    ''' config.
    ''' </summary>
    Private mblnSettingOrderType As Boolean
    ''' <summary>
    ''' Set while PushOrderParameters writes the config, so the ConfigurationChanged it raises is
    ''' not applied a second time.
    ''' </summary>
    Private mblnOrderParametersChanging As Boolean
    Private mblnBeginDisplayUpdate As Boolean
    Private mblnInitialized As Boolean
    Private mblnHandlersAdded As Boolean
    Private mblnPositionRegistered As Boolean
    Private mstrTemplateID As String = ""
    ''' <summary>
    ''' The activation state last seen in the config, kept so ConfigurationChanged can tell a newly
    ''' checked activation or category from one that was already on.
    ''' </summary>
    Private mblnActivationChecked As Boolean
    Private meActivationCatagory As ActivationCatagoryType = ActivationCatagoryType.Undefined

    ''' <summary>The order template picked on the template tabs ("" while none is).</summary>
    Public ReadOnly Property TemplateID() As String
        Get
            Return mstrTemplateID
        End Get
    End Property

#Region " Wiring "

    Private Sub AddHandlers()
        ' The flag makes repeated calls harmless, so no handler is attached twice.
        If mblnHandlersAdded Then Exit Sub
        mblnHandlersAdded = True
        AddHandler Me.GotFocus, AddressOf VolumeButtons_GotFocus
        AddHandler Me.Resize, AddressOf VolumeButtons_Resize
        AddHandler Me.FontChanged, AddressOf VolumeButtons_FontChanged
        AddHandler numLeftVolume.GotFocus, AddressOf numLeftVolume_GotFocus
        AddHandler numLeftVolume.SizeChanged, AddressOf numLeftVolume_SizeChanged
        AddHandler numRightVolume.GotFocus, AddressOf numRightVolume_GotFocus
        AddHandler ddcbOCOs.CheckedChanged, AddressOf ddcbOCOs_CheckedChanged
        AddHandler bcbTrail.CheckedChanged, AddressOf Modifier_CheckedChanged
        AddHandler bcbGTC.CheckedChanged, AddressOf Modifier_CheckedChanged
        AddHandler bcbMX.CheckedChanged, AddressOf Modifier_CheckedChanged
        AddHandler bcbAlert.CheckedChanged, AddressOf Modifier_CheckedChanged
    End Sub

    Private Sub RegisterContractPositionEvents()
        ' Nothing to attach without a position, and a second registration would make each event
        ' run its handler twice.
        If moContractPosition Is Nothing OrElse mblnPositionRegistered Then Exit Sub
        AddHandler moContractPosition.Loaded, AddressOf moContractPosition_Loaded
        AddHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        AddHandler moContractPosition.PositionUpdate, AddressOf moContractPosition_PositionUpdate
        mblnPositionRegistered = True
        ' A position that had already finished loading before registration still builds the pad
        ' once.
        If moContractPosition.Complete Then moContractPosition_Loaded()
    End Sub

    Private Sub DeregisterContractPositionEvents()
        If moContractPosition Is Nothing OrElse Not mblnPositionRegistered Then Exit Sub
        RemoveHandler moContractPosition.Loaded, AddressOf moContractPosition_Loaded
        RemoveHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        RemoveHandler moContractPosition.PositionUpdate, AddressOf moContractPosition_PositionUpdate
        mblnPositionRegistered = False
    End Sub

    ''' <summary>
    ''' A market change rebuilds the pad the same way a first load does; the center price is not
    ''' used here.
    ''' </summary>
    Private Sub moContractPosition_MarketChanged(ByVal poCenterPrice As Price?)
        moContractPosition_Loaded()
    End Sub

    ''' <summary>A loaded (or changed) market rebuilds the parameter buttons and resets the pad.</summary>
    Private Sub moContractPosition_Loaded()
        If Me.IsDisposed Then Exit Sub
        ' Position events can arrive off the UI thread, so the call is queued onto it and this
        ' invocation ends.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf moContractPosition_Loaded))
            Exit Sub
        End If
        Try
            If Not IsLoaded Then Exit Sub
            ' Each new market starts with a fresh activation built for that market.
            moActivation = New APIPlus.Activation(moContractPosition.Market)
            ' The parameter buttons are rebuilt first so that the Reset below, through
            ' SetOrderType and PushOrderParameters, writes into a config bound to the new market.
            CreatePriceTypeTabs()
            Reset(False)
            UpdateOrderToolbarDisplay("", False)
            moContractPosition_PositionUpdate(False)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moContractPosition_PositionUpdate(ByVal pbUPLOnly As Boolean)
        ' Updates that change only the UPL leave the net label as it is.
        If pbUPLOnly OrElse Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            ' The marshalled call passes False, because UPL-only updates were already filtered out
            ' above.
            Me.BeginInvoke(New MethodInvoker(Sub() moContractPosition_PositionUpdate(False)))
            Exit Sub
        End If
        Dim liNet As Integer = 0
        ' With no position the net counts as 0. Only the size is shown, so a net of -3 reads "3".
        If moContractPosition IsNot Nothing AndAlso moContractPosition.Position IsNot Nothing Then liNet = moContractPosition.Position.Net
        lblRVolumeNet.Text = Math.Abs(liNet).ToString()
    End Sub

    ''' <summary>The parameter buttons are rebuilt for the market (its order types, links and activations).</summary>
    Private Sub CreatePriceTypeTabs()
        ' The config gets the market before Init, so the buttons are built from that market's
        ' order types, links and activations.
        If moContractPosition IsNot Nothing Then moOrderParameters.Market = moContractPosition.Market
        moOrderParameters.QueueOrdersOnly = mblnQueueOrdersOnly
        OrderButtons.Init(moOrderParameters)
    End Sub

    Private Sub bbPull_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbPull.Click
        RaiseEvent PullOrders()
    End Sub

    Private Sub bbFlatten_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbFlatten.Click
        RaiseEvent FlattenPosition()
    End Sub

    Private Sub bbReverse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbReverse.Click
        RaiseEvent ReversePosition()
    End Sub

    Private Sub Bar_SuggestedSizeChanged() Handles OCOBar.SuggestedSizeChanged, AutoOCOBar.SuggestedSizeChanged, StopLimitBar.SuggestedSizeChanged, MaxShowBar.SuggestedSizeChanged
        SetMinSize()
    End Sub

    ''' <summary>An OCO leg takes the volume of the box in use.</summary>
    Private Sub OCOBar_CheckVolume(ByRef piVolume As Integer) Handles OCOBar.CheckVolume
        ' Whichever box is in use supplies the volume. With the right box in use holding 5, the
        ' leg gets 5; an empty box leaves piVolume as the bar passed it.
        Dim loBox As NumPicker2 = If(meCurrentVolume = CurrentVolumeType.RIGHT, numRightVolume, numLeftVolume)
        If loBox.Value.HasValue Then piVolume = CInt(loBox.Value.Value)
    End Sub

    Private Sub OCOBar_OrderSubmitted() Handles OCOBar.OrderSubmitted
        ' An AutoVolume of -1 leaves the volume as it is after an OCO submit; any other value is
        ' set as the current volume.
        If GlobalCore IsNot Nothing AndAlso GlobalCore.Settings.ContractSettings.AutoVolume <> -1 Then
            SetCurrentVolume(GlobalCore.Settings.ContractSettings.AutoVolume)
        End If
    End Sub

    Private Sub numLeftVolume_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numLeftVolume.TextChanged
        ' The Auto OCO bar follows the left box's volume whenever that box has a value.
        If numLeftVolume.Value.HasValue Then AutoOCOBar.Volume = CInt(numLeftVolume.Value.Value)
    End Sub

    Private Function IsActivation(ByVal peType As ActivationType) As Boolean
        ' Any type other than Immediate counts, Queue included; DisplayActivation and
        ' PushOrderParameters therefore test for Queue on their own where it must be told apart.
        Return peType <> ActivationType.Immediate
    End Function

#End Region

#Region " Order parameters "

    ''' <summary>
    ''' The parameter buttons changed the config: their state is applied (a newly checked activation
    ''' opens its dialog; market on close its own; queue orders needs none).
    ''' </summary>
    Private Sub moOrderParameters_ConfigurationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles moOrderParameters.ConfigurationChanged
        ' This skips the echo raised by PushOrderParameters, and it skips any change made before a
        ' market is loaded, since moContractPosition.Market is read below.
        If mblnOrderParametersChanging OrElse Not IsLoaded Then Exit Sub
        Dim loMarket As APIPlus.Market = moContractPosition.Market
        ' The activation is new if it has just been checked, or if it stays checked but its
        ' category changed: a switch from Queued to MarketOnClose opens the MOC dialog again.
        Dim lblnActivationNew As Boolean = moOrderParameters.ActivationChecked AndAlso
            (Not mblnActivationChecked OrElse meActivationCatagory <> moOrderParameters.ActivationCatagory)
        Dim loActivation As APIPlus.Activation = moActivation
        Dim loMOC As MarketOnClose = moMOC
        ' Unchecking returns to a default activation and switches off market on close.
        If Not moOrderParameters.ActivationChecked Then
            loActivation = New APIPlus.Activation(loMarket)
            If loMOC IsNot Nothing Then loMOC.Enabled = False
        ElseIf lblnActivationNew Then
            Select Case moOrderParameters.ActivationCatagory
                Case ActivationCatagoryType.MarketOnClose
                    ' Market on close replaces the activation, and its dialog edits the pad's
                    ' current MOC object. The dialog's result comes back later through MOCChanged.
                    loActivation = New APIPlus.Activation(loMarket)
                    mfrmMOC = New frmMOC
                    mfrmMOC.Display(Me.ParentForm, PopupLocation(mfrmMOC), loMarket, loMOC)
                Case ActivationCatagoryType.Queued
                    If loMOC IsNot Nothing Then loMOC.Enabled = False
                    ' A queued activation needs no dialog and is built here with QueueSubmit off.
                    loActivation = New APIPlus.Activation(loMarket, ActivationType.Queue)
                    loActivation.QueueSubmit = False
                Case Else
                    If loMOC IsNot Nothing Then loMOC.Enabled = False
                    ' The dialog starts from the current activation, unless there is none or it is
                    ' a queue activation; in those cases it starts from a default one.
                    If loActivation Is Nothing OrElse loActivation.Type = ActivationType.Queue Then loActivation = New APIPlus.Activation(loMarket)
                    mfrmActivation = New frmActivation
                    ' SetOrderType below runs at once with loActivation, and what the dialog
                    ' settles arrives afterwards through ActivationChanged and the Activation
                    ' property.
                    mfrmActivation.Display(Me.ParentForm, PopupLocation(mfrmActivation), loMarket, loActivation, False)
            End Select
        End If
        ' These are recorded before SetOrderType, so the next change compares against this state.
        mblnActivationChecked = moOrderParameters.ActivationChecked
        meActivationCatagory = moOrderParameters.ActivationCatagory

        ' An unchecked price type means plain market click trading.
        Dim lePriceType As PriceType = If(moOrderParameters.PriceTypeChecked, moOrderParameters.PriceTypeDisplayed, PriceType.Market)
        Dim leOrderLink As OrderLink = OrderLink.None
        If moOrderParameters.OrderLinkChecked Then
            ' The config shows Auto OCO as ASO, and the pad stores it as AutoOCO;
            ' PushOrderParameters maps the same pair back the other way.
            leOrderLink = If(moOrderParameters.OrderLinkDisplayed = OrderLink.ASO, OrderLink.AutoOCO, moOrderParameters.OrderLinkDisplayed)
        End If
        SetOrderType(lePriceType, moOrderParameters.TrailingChecked, leOrderLink, moOrderParameters.GTCChecked, loActivation,
                     moOrderParameters.MaxShowChecked, loMOC, moOrderParameters.AlertsChecked)
    End Sub

    ''' <summary>Just below the parameter buttons, kept on the screen.</summary>
    Private Function PopupLocation(ByVal poForm As Form) As Point
        ' The bottom-left corner of the parameter buttons, in screen coordinates, is where the
        ' popup is anchored.
        Dim loPoint As Point = OrderButtons.PointToScreen(New Point(0, OrderButtons.Height))
        Return modGlobal.GetBestDisplayLocation(loPoint, poForm.Size, OrderButtons.DisplayRectangle)
    End Function

    Private Sub mfrmActivation_ActivationChanged(ByVal poActivation As APIPlus.Activation) Handles mfrmActivation.ActivationChanged
        Activation = poActivation
    End Sub

    Private Sub mfrmMOC_MOCChanged(ByVal poMOC As MarketOnClose) Handles mfrmMOC.MOCChanged
        MOC = poMOC
    End Sub

    ''' <summary>
    ''' The popup is gone: the pad's activation is applied again, which settles the activation button
    ''' (kept checked while the popup was open) on what the pad holds.
    ''' </summary>
    Private Sub mfrmActivation_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mfrmActivation.Closed
        ' The popup reference is cleared first, so that PushOrderParameters, reached through the
        ' Activation setter, no longer keeps the activation button checked on account of an open
        ' popup.
        mfrmActivation = Nothing
        Activation = moActivation
    End Sub

    ''' <summary>As for the activation popup; the MOC popup's Cancel disables the pad's MOC without telling.</summary>
    Private Sub mfrmMOC_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mfrmMOC.Closed
        ' The same order is used for the MOC popup: clear the reference, then reapply, so the
        ' button settles on whether moMOC is still enabled.
        mfrmMOC = Nothing
        MOC = moMOC
    End Sub

    ''' <summary>Writes the settled order type back to the config the parameter buttons show.</summary>
    Private Sub PushOrderParameters(ByVal pblnIsAlert As Boolean)
        ' The config's ConfigurationChanged, raised below, comes back to this class; the flag
        ' makes that handler return straight away.
        mblnOrderParametersChanging = True
        Try
            With moOrderParameters
                ' The assignments are batched between BeginUpdates and EndUpdates, and the change
                ' is then announced once.
                .BeginUpdates()
                .TrailingChecked = mblnIsTrail
                .GTCChecked = mblnIsGTC
                .MaxShowChecked = mblnIsMaxShow
                .AlertsChecked = pblnIsAlert
                ' A price type other than Market shows as checked; the displayed type is only
                ' written while it is checked, so the last one picked stays in the button.
                .PriceTypeChecked = (mePriceType <> PriceType.Market)
                If .PriceTypeChecked Then .PriceTypeDisplayed = mePriceType
                .OrderLinkChecked = (meOrderlink <> OrderLink.None)
                If .OrderLinkChecked Then .OrderLinkDisplayed = If(meOrderlink = OrderLink.AutoOCO, OrderLink.ASO, meOrderlink)
                ' Market on close counts only while it is enabled; an unused MarketOnClose object
                ' does not check anything.
                Dim lblnMOC As Boolean = moMOC IsNot Nothing AndAlso moMOC.Enabled
                ' The button that opened a popup stays checked until the popup closes.
                .ActivationChecked = lblnMOC OrElse (moActivation IsNot Nothing AndAlso IsActivation(moActivation.Type)) OrElse
                    mfrmActivation IsNot Nothing OrElse mfrmMOC IsNot Nothing
                ' The category is written only for market on close or a queue activation. Any
                ' other category the config holds is left as it is.
                If lblnMOC Then
                    .ActivationCatagory = ActivationCatagoryType.MarketOnClose
                ElseIf moActivation IsNot Nothing AndAlso moActivation.Type = ActivationType.Queue Then
                    .ActivationCatagory = ActivationCatagoryType.Queued
                End If
                ' Mirrored here so that the next ConfigurationChanged does not treat this pushed
                ' state as a newly checked activation.
                mblnActivationChecked = .ActivationChecked
                meActivationCatagory = .ActivationCatagory
                .EndUpdates()
                .RaiseConfigChanged()
            End With
        Finally
            ' The flag is cleared in Finally, so a failed push cannot leave config changes ignored
            ' for good.
            mblnOrderParametersChanging = False
        End Try
    End Sub

    ''' <summary>
    ''' Applies an order type with its modifiers: an alert or a market-on-close makes a plain order
    ''' with nothing else; an order type other than stop-limit takes no link and no trailing;
    ''' trailing needs an outright (no VPT, not a spreadsheet), GTC and max show the market's
    ''' support; a queued activation, a spreadsheet or a market-on-close drops the link, and an OCO
    ''' no activation. Shows the bars the result needs and raises what changed.
    ''' </summary>
    Public Sub SetOrderType(ByVal pePriceType As PriceType, ByVal pblnIsTrail As Boolean, ByVal peOrderlink As OrderLink,
                            ByVal pblnIsGTC As Boolean, ByVal poActivation As APIPlus.Activation, ByVal pblnIsMaxShow As Boolean,
                            ByVal poMOC As MarketOnClose, ByVal pblnIsAlert As Boolean)
        ' The checkbox changes and the config push below can call back into this method; such
        ' calls are ignored until this run ends.
        If Not IsLoaded OrElse mblnSettingOrderType Then Exit Sub
        mblnSettingOrderType = True
        ' These are declared outside the Try, so the events at the end can be raised after the
        ' guard is cleared.
        Dim lblnPriceTypeChanged, lblnLinkChanged, lblnActivationChanged As Boolean
        Try
            Dim loMarket As APIPlus.Market = moContractPosition.Market
            Dim lblnSpreadsheet As Boolean = moContractPosition.Contract.ContractType = ContractType.Spreadsheet
            moMOC = If(poMOC, New MarketOnClose())
            ' An alert wins over market on close. With either one on, every other modifier is
            ' cleared: for example, Limit with GTC plus an alert becomes Market with nothing else.
            If pblnIsAlert Then moMOC.Enabled = False
            If pblnIsAlert OrElse moMOC.Enabled Then
                pePriceType = PriceType.Market
                pblnIsTrail = False
                peOrderlink = OrderLink.None
                pblnIsGTC = False
                poActivation = Nothing
                pblnIsMaxShow = False
            End If
            ' Only Market and StopLimit keep a link and trailing; Limit or StopMarket, for
            ' example, drop both.
            If pePriceType <> PriceType.Market AndAlso pePriceType <> PriceType.StopLimit Then
                pblnIsTrail = False
                peOrderlink = OrderLink.None
            End If

            lblnPriceTypeChanged = (mePriceType <> pePriceType)
            mePriceType = pePriceType
            ' GTC and max show stay on only where the market supports them, whatever the caller
            ' asked for.
            mblnIsGTC = pblnIsGTC AndAlso loMarket.IsOrderTypeSupported(OrderType.GoodTillCanceled)
            mblnIsMaxShow = pblnIsMaxShow AndAlso loMarket.IsOrderTypeSupported(OrderType.MaximumShow)

            Dim loActivation As APIPlus.Activation = poActivation
            ' A spreadsheet contract always gets a default activation, whatever the caller passed.
            If lblnSpreadsheet OrElse loActivation Is Nothing Then loActivation = New APIPlus.Activation(loMarket)
            ' In queue-only mode any activation other than a queue one is swapped for a queue
            ' activation with QueueSubmit off.
            If mblnQueueOrdersOnly AndAlso loActivation.Type <> ActivationType.Queue Then
                loActivation = New APIPlus.Activation(loMarket, ActivationType.Queue)
                loActivation.QueueSubmit = False
            End If
            ' Equals compares the stored activation with the new one, so passing the same settings
            ' again raises no ActivationChanged.
            lblnActivationChanged = moActivation Is Nothing OrElse Not moActivation.Equals(loActivation)
            moActivation = loActivation

            ' A spreadsheet, a queue activation or an enabled market on close each clear the link.
            If lblnSpreadsheet OrElse moActivation.Type = ActivationType.Queue OrElse moMOC.Enabled Then peOrderlink = OrderLink.None
            ' OCO cannot carry a non-immediate activation, so the activation is dropped back to
            ' default. Queue never reaches this point, because a queue activation has already
            ' cleared the link.
            If peOrderlink = OrderLink.OrderCancelsOrder AndAlso IsActivation(moActivation.Type) Then
                moActivation = New APIPlus.Activation(loMarket)
                lblnActivationChanged = True
            End If
            lblnLinkChanged = (meOrderlink <> peOrderlink)
            meOrderlink = peOrderlink
            ' Trailing survives only with no link, an outright contract and a market without VPT.
            mblnIsTrail = pblnIsTrail AndAlso meOrderlink = OrderLink.None AndAlso Not lblnSpreadsheet AndAlso loMarket.VPT Is Nothing

            ' The hidden switch buttons are written only when they differ, so their CheckedChanged
            ' handlers do not fire for no reason.
            If bcbTrail.Checked <> mblnIsTrail Then bcbTrail.Checked = mblnIsTrail
            If bcbGTC.Checked <> mblnIsGTC Then bcbGTC.Checked = mblnIsGTC
            If bcbMX.Checked <> mblnIsMaxShow Then bcbMX.Checked = mblnIsMaxShow
            If bcbAlert.Checked <> pblnIsAlert Then bcbAlert.Checked = pblnIsAlert

            ' In template mode every parameter bar is hidden, whatever order type is held.
            Dim lblnTemplates As Boolean = bcbOrderTypeTemplates.Checked
            Dim lblnStopLimit As Boolean = Not lblnTemplates AndAlso mePriceType = PriceType.StopLimit
            Dim lblnMaxShow As Boolean = Not lblnTemplates AndAlso mblnIsMaxShow
            ShowBar(StopLimitBar, lblnStopLimit)
            ' The stop-limit and max-show bars are reset on every run, shown or not.
            StopLimitBar.Reset()
            ShowBar(MaxShowBar, lblnMaxShow)
            MaxShowBar.Reset()
            ShowBar(OCOBar, Not lblnTemplates AndAlso meOrderlink = OrderLink.OrderCancelsOrder)
            ShowBar(AutoOCOBar, Not lblnTemplates AndAlso (meOrderlink = OrderLink.AutoOCO OrElse meOrderlink = OrderLink.AutoLiq))
            ' The OCO bars are reset only when the link itself changes.
            If lblnLinkChanged Then
                OCOBar.Reset()
                AutoOCOBar.Reset()
            End If
            ShowBar(pnlLeftBars, lblnStopLimit OrElse lblnMaxShow)
            ' The left column fits the wider of the bars it shows, plus 3: a stop-limit minimum of
            ' 150 with a max-show minimum of 90 gives 153.
            If lblnStopLimit OrElse lblnMaxShow Then pnlLeftBars.Width = Math.Max(If(lblnStopLimit, StopLimitBar.MinSize.Width, 0), If(lblnMaxShow, MaxShowBar.MinSize.Width, 0)) + 3
            ShowBar(pnlAlert, pblnIsAlert)
            DisplayActivation()
            ' The settled state is written back to the config the parameter buttons show.
            PushOrderParameters(pblnIsAlert)
            SetMinSize()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            ' The guard is cleared even after an exception, so later calls are not ignored.
            mblnSettingOrderType = False
        End Try
        ' The events are raised only after the guard is cleared, so handlers that call
        ' SetOrderType again are not ignored.
        If lblnLinkChanged Then RaiseEvent OrderLinkChanged(meOrderlink)
        If lblnPriceTypeChanged Then RaiseEvent PriceTypeChanged(mePriceType)
        If lblnActivationChanged Then RaiseEvent ActivationChanged(moActivation)
    End Sub

    Private Sub ShowBar(ByVal poBar As Control, ByVal pblnShow As Boolean)
        poBar.Visible = pblnShow
        ' The Tag records the intended visibility, because Visible also depends on the parents and
        ' reads False while the pad is hidden; IsShown and WidthPanelControls read the Tag.
        poBar.Tag = If(pblnShow, "Show", "Hide")
    End Sub

    ''' <summary>Shown by ShowBar (its Tag; Visible also reads the parents, hidden while the pad is).</summary>
    Private Function IsShown(ByVal poBar As Control) As Boolean
        Return poBar.Tag IsNot Nothing AndAlso poBar.Tag.ToString() = "Show"
    End Function

    ''' <summary>Back to plain click trading (trailing, GTC and max show kept unless the ResetOrderType setting or pblnForce clears them).</summary>
    Public Sub Reset(Optional ByVal pblnForce As Boolean = False)
        If Not IsLoaded Then Exit Sub
        ' Modifiers are kept unless pblnForce or the ResetOrderType setting says otherwise. With
        ' both off, lblnKeep is True and a trailing GTC order becomes a trailing GTC market order;
        ' with either on, everything is cleared.
        Dim lblnKeep As Boolean = Not (pblnForce OrElse (GlobalCore IsNot Nothing AndAlso GlobalCore.Settings.ContractSettings.ResetOrderType))
        SetOrderType(PriceType.Market, lblnKeep AndAlso mblnIsTrail, OrderLink.None, lblnKeep AndAlso mblnIsGTC,
                     New APIPlus.Activation(moContractPosition.Market), lblnKeep AndAlso mblnIsMaxShow, New MarketOnClose(),
                     lblnKeep AndAlso bcbAlert.Checked)
    End Sub

    ''' <summary>The activation or market-on-close text under the pad (collapsed when there is none).</summary>
    Private Sub DisplayActivation()
        Dim lsLines As String() = New String() {}
        ' In template mode no activation text is shown, and the panel collapses to 0.
        If Not bcbOrderTypeTemplates.Checked Then
            If moMOC IsNot Nothing AndAlso moMOC.Enabled Then
                lsLines = moMOC.DisplayValues
            ElseIf moActivation IsNot Nothing AndAlso IsActivation(moActivation.Type) AndAlso moActivation.Type <> ActivationType.Queue Then
                lsLines = moActivation.ToDisplayLines.ToArray()
            End If
        End If
        txtActivation.Lines = lsLines
        ttTips.SetToolTip(txtActivation, txtActivation.Text)
        Dim liHeight As Integer = 0
        If lsLines.Length > 0 Then
            ' The height is one font height per line, plus 5, plus the vertical padding: 2 lines
            ' at 13 pixels with padding 4 gives 2*13+5+4 = 35.
            liHeight = lsLines.Length * txtActivation.Font.Height + 5 + pnlActivation.Padding.Vertical
        End If
        ' The height is set only on a change, which avoids needless layout passes.
        If pnlActivation.Height <> liHeight Then pnlActivation.Height = liHeight
    End Sub

#End Region

#Region " Layout "

    ''' <summary>
    ''' The switch row: flatten, reverse and the template switch, then the template tabs (templates
    ''' on) or the order parameter buttons. The older switch buttons are not shown.
    ''' </summary>
    Private Sub UpdateOrderToolbarDisplay(ByVal psTemplateID As String, ByVal pblnReloadTemplates As Boolean)
        ' Laying out the row can trigger events that call back here; a nested call is ignored.
        If mblnBeginDisplayUpdate Then Exit Sub
        mblnBeginDisplayUpdate = True
        pnlOrderSwitches.SuspendLayout()
        Try
            Dim lblnTemplates As Boolean = bcbOrderTypeTemplates.Checked
            ' Template tabs are rebuilt on request, or when there are none yet.
            If lblnTemplates AndAlso (pblnReloadTemplates OrElse ddTemplates.Count() = 0) Then CreateTemplateTabs()
            ' An ID is selected only if a tab with that ID exists; otherwise the stored template
            ' ID is left unchanged.
            If lblnTemplates AndAlso psTemplateID <> "" AndAlso ddTemplates(psTemplateID) IsNot Nothing Then
                ddTemplates.SelectItem(psTemplateID, True)
                mstrTemplateID = psTemplateID
            End If
            Dim liLeft As Integer = 0
            ' This lays out the shown controls left to right from 0, and a hidden control does not
            ' move liLeft: with Flatten 50 wide and Reverse hidden, the template switch starts at
            ' 50.
            Dim Place = Sub(poControl As Control, pblnShow As Boolean)
                            poControl.Visible = pblnShow
                            poControl.Tag = If(pblnShow, "Show", "Hide")
                            If pblnShow Then
                                poControl.Location = New Point(liLeft, 0)
                                liLeft = poControl.Right
                            End If
                        End Sub
            ' Flatten and Reverse each appear only when their flag is set in the toolbar type.
            Place(bbFlatten, (meOrderToolbar And OrderToolbarType.Flatten) = OrderToolbarType.Flatten)
            Place(bbReverse, (meOrderToolbar And OrderToolbarType.Reverse) = OrderToolbarType.Reverse)
            Place(bcbOrderTypeTemplates, True)
            Place(ddTemplates, lblnTemplates)
            Place(bbEditTemplate, lblnTemplates)
            Place(OrderButtons, Not lblnTemplates)
            ' The older switch buttons are placed hidden, tagged "Hide", so WidthPanelControls
            ' leaves them out of the width. SetOrderType still reads and sets their Checked
            ' values.
            For Each loOld As Control In New Control() {bcbTrail, bcbMX, ddOrderTypes, ddcbOCOs, bcbGTC, ddcbActivation, bcbAlert}
                Place(loOld, False)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            pnlOrderSwitches.ResumeLayout()
            mblnBeginDisplayUpdate = False
        End Try
        ' Called after the guard is released; it only marks a resize for the timer.
        SetMinSize()
    End Sub

    Private Sub CreateTemplateTabs()
        ddTemplates.Clear()
        Dim loItems As New List(Of DropDownItem)
        ' One tab per template known to the template manager; the UniqueID serves as name, tag and
        ' parent list name.
        For Each loTemplate As Templates.OrderSubmissionTemplateBase In OrderTemplateManager.Instance.Templates
            loItems.Add(New DropDownItem() With {.Name = loTemplate.UniqueID, .TextDropdown = loTemplate.Name,
                                                 .Tag = loTemplate.UniqueID, .ParentListName = loTemplate.UniqueID})
        Next
        ddTemplates.SetTabs(loItems)
    End Sub

    Private Sub bcbOrderTypeTemplates_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbOrderTypeTemplates.CheckedChanged
        ' Switching templates on or off reapplies the current order type, so the bars and
        ' activation text hide or return for the new mode.
        UpdateOrderToolbarDisplay(mstrTemplateID, True)
        SetOrderType(mePriceType, mblnIsTrail, meOrderlink, mblnIsGTC, moActivation, mblnIsMaxShow, moMOC, bcbAlert.Checked)
    End Sub

    Private Sub ddTemplates_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTemplates.CheckedChanged
        ' A cleared or unchecked tab leaves no template selected.
        mstrTemplateID = If(poDropDownItem IsNot Nothing AndAlso poDropDownItem.ParentChecked, poDropDownItem.Name, "")
    End Sub

    Private Sub bbEditTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbEditTemplate.Click
        If Not IsLoaded Then Exit Sub
        ' When the builder reports a template ID, the tabs are reloaded and that template is
        ' selected.
        moTemplateBuilder = frmTemplateBuilder.Display(bbEditTemplate, moContractPosition.Market, mstrTemplateID,
                                                       Sub(psTemplateID As String) UpdateOrderToolbarDisplay(psTemplateID, True))
    End Sub

    ''' <summary>Marks a resize as due; the resize timer fits the pad once per tick.</summary>
    Private Sub SetMinSize()
        ' Calls are coalesced: any number of them before a tick cause one resize.
        If moResizeTimer IsNot Nothing Then moResizeTimer.Tag = True
    End Sub

    Private Sub moResizeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles moResizeTimer.Tick
        ' A Tag that was never set counts as False.
        If Not CBool(If(moResizeTimer.Tag, False)) Then Exit Sub
        moResizeTimer.Tag = False
        Dim loSize As New Size(MinWidth(), MinHeight())
        ' The size is only assigned when it differs, so a settled pad raises no Resize.
        If Not Me.Size.Equals(loSize) Then Me.Size = loSize
    End Sub

    ''' <summary>The widest row (switches, shown parameter bars, the volume rows), the pull column and the padding.</summary>
    Public Function MinWidth() As Integer
        ' The pull column widens only the switch and parameter rows. The volume rows are compared
        ' afterwards without it: with switches at 200, the pull column 40 and volume rows at 230,
        ' the result is 240 plus padding.
        Dim liWidth As Integer = WidthPanelControls(pnlOrderSwitches)
        liWidth = Math.Max(liWidth, WidthPanelControls(pnlOrderTypeParams))
        liWidth += pnlPull.Width
        liWidth = Math.Max(liWidth, WidthPanelControls(pnlLeftClick))
        liWidth = Math.Max(liWidth, DEF_MINWIDTH)
        Return liWidth + Me.Padding.Horizontal
    End Function

    ''' <summary>The switch row's bottom, raised to the tallest shown parameter bar, plus the activation and alert rows.</summary>
    Public Function MinHeight() As Integer
        Dim liHeight As Integer = pnlOrderSwitches.Bottom
        ' Bar tops are measured from the parameter panel's top plus its vertical padding.
        Dim liParams As Integer = pnlOrderTypeParams.Top + pnlOrderTypeParams.Padding.Vertical
        If IsShown(StopLimitBar) Then liHeight = Math.Max(liHeight, liParams + StopLimitBar.Top + StopLimitBar.MinSize.Height)
        If IsShown(MaxShowBar) Then liHeight = Math.Max(liHeight, liParams + MaxShowBar.Top + MaxShowBar.MinSize.Height)
        If IsShown(OCOBar) Then liHeight = Math.Max(liHeight, liParams + OCOBar.Top + OCOBar.MinHeight)
        If IsShown(AutoOCOBar) Then liHeight = Math.Max(liHeight, liParams + AutoOCOBar.Top + AutoOCOBar.MinSize.Height)
        ' The activation panel is always added, and it adds 0 when DisplayActivation has collapsed
        ' it.
        liHeight += pnlActivation.Height
        If IsShown(pnlAlert) Then liHeight += pnlAlert.Height
        Return liHeight + Me.Padding.Bottom
    End Function

    Private Function WidthPanelControls(ByVal poPanel As Panel) As Integer
        Dim liWidth As Integer = 0
        For Each loChild As Control In poPanel.Controls
            ' Children with zero width or a "Hide" tag are skipped, and untagged ones count. Right
            ' is used, so a child at 100 that is 40 wide makes the panel 140.
            If loChild.Width > 0 AndAlso (loChild.Tag Is Nothing OrElse loChild.Tag.ToString() <> "Hide") Then liWidth = Math.Max(liWidth, loChild.Right)
        Next
        Return liWidth
    End Function

#End Region

#Region " Settings "

    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        If poNode Is Nothing Then Return
        ' The boxes' text is stored as shown, so empty boxes are saved empty.
        SaveAttribute(poNode, "LVol", numLeftVolume.Text)
        SaveAttribute(poNode, "RVol", numRightVolume.Text)
        SaveAttribute(poNode, "MaxShow", MaxShow.ToString())
    End Sub

    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        If poNode Is Nothing Then Return
        ' Missing attributes fall back to 1 for each volume and 0 for max show.
        numLeftVolume.Text = GetAttribute(poNode, "LVol", "1")
        numRightVolume.Text = GetAttribute(poNode, "RVol", "1")
        MaxShow = CInt(GetAttribute(poNode, "MaxShow", "0"))
    End Sub

#End Region

End Class
