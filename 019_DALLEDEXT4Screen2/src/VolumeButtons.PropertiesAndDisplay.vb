' Holds the properties, layout and focus handling for the VolumeButtons control. It keeps a left
' and a right volume entry and remembers which one is current. A single shared NumPickerBar is
' attached only to the current entry. Changes to order link, activation, MOC and the modifier
' checkboxes all go through SetOrderType, which receives the full current state each time. Layout
' is recomputed in UpdateDisplay, which font changes, size changes and ShowPull trigger, and which
' does nothing until mblnInitialized is set. Init binds a ContractPosition to the OCO, auto-OCO
' and stop-limit bars, and OnLoad applies images, fonts, limits and the default activation.
Option Strict Off
Option Explicit On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.T4Screen2.OrderTemplateManagement

Partial Public Class VolumeButtons
    Inherits ctlCoreBase
    Implements ISettings

    Public Event PullOrders As PullOrdersEventHandler
    Public Event FlattenPosition As FlattenPositionEventHandler
    Public Event ReversePosition As ReversePositionEventHandler
    Public Event OrderLinkChanged As OrderLinkChangedEventHandler
    Public Event PriceTypeChanged As PriceTypeChangedEventHandler
    Public Event ActivationChanged As ActivationChangedEventHandler
    ''' <summary>
    ''' Declared Shadows, so this event hides the base control's MouseUp and uses its own
    ''' MouseUpEventHandler delegate instead of the standard one.
    ''' </summary>
    Public Shadows Event MouseUp As MouseUpEventHandler

#Region "Declarations"
    'reused forms
    Private WithEvents mfrmActivation As frmActivation
    Private WithEvents mfrmMOC As frmMOC
    Private WithEvents moTemplateBuilder As frmTemplateBuilder

    Private WithEvents moResizeTimer As System.Windows.Forms.Timer

#End Region

#Region "Subs and Functions"

    Public ReadOnly Property DefaultFontSize() As Integer
        Get
            Return DEF_FONTSIZE
        End Get
    End Property
    ''' <summary>
    ''' True only when a contract position has been set and reports itself Complete; OnLoad uses it
    ''' to decide whether a default Activation can be built from the position's market.
    ''' </summary>
    Private ReadOnly Property IsLoaded() As Boolean
        Get
            Return (Not moContractPosition Is Nothing) AndAlso moContractPosition.Complete
        End Get
    End Property


    ''' <summary>
    ''' Setting the picker immediately re-runs UpdateCurrentVolume, so the new bar is attached to
    ''' whichever entry is current right now and the other entry is cleared.
    ''' </summary>
    Public WriteOnly Property NumPickerBar() As NumPickerBar2
        Set(ByVal Value As NumPickerBar2)
            moNumPickerBar = Value
            UpdateCurrentVolume()
        End Set
    End Property

    Public ReadOnly Property CurrentVolume() As CurrentVolumeType
        Get
            Return meCurrentVolume
        End Get
    End Property

    Public Property Orderlink() As OrderLink
        Get
            Return meOrderlink
        End Get
        Set(ByVal Value As OrderLink)
            ' The setter stores nothing itself; it hands the new link to SetOrderType together
            ' with the current price type, trail, GTC, activation, MaxShow, MOC and alert states,
            ' so SetOrderType decides the resulting meOrderlink.
            Call SetOrderType(mePriceType, bcbTrail.Checked, Value, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)
        End Set
    End Property

    Public Property Activation() As APIPlus.Activation
        Get
            Return moActivation
        End Get
        Set(ByVal Value As APIPlus.Activation)
            ' Same pattern as Orderlink: the new activation is applied only through SetOrderType,
            ' alongside every other current order setting.
            Call SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, Value, bcbMX.Checked, moMOC, bcbAlert.Checked)
        End Set
    End Property

    Public Property MOC() As MarketOnClose
        Get
            Return moMOC
        End Get
        Set(ByVal Value As MarketOnClose)
            ' Same pattern as Orderlink: the new MOC value is applied only through SetOrderType,
            ' alongside every other current order setting.
            Call SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, moActivation, bcbMX.Checked, Value, bcbAlert.Checked)
        End Set
    End Property


    Public Property EnableRightClickVolume() As Boolean
        Get
            Return mblnEnableRightClickVolume
        End Get
        Set(ByVal Value As Boolean)
            mblnEnableRightClickVolume = Value
            Try
                Me.SuspendLayout()

                If Value Then
                    pnlRightClick.Show()
                Else
                    pnlRightClick.Hide()
                End If
                'CHANGED ORDER OF PULL/PANEL BECAUSE IF PNLPULL.WIDTH = 0 THEN PANEL HAS NO HEIGHT OR WIDTH.
                pnlRightClick.SendToBack()
                ' SendToBack changes the z-order, and docked controls at the back are laid out
                ' first, so calling it on the left panel last puts it first in the docking order.
                pnlLeftClick.SendToBack()
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                Me.ResumeLayout()
                ' Runs after ResumeLayout so the minimum size is computed from the panel
                ' visibility that was just applied.
                SetMinSize()
            End Try
        End Set
    End Property

    Public Property EnableRightClickNet() As Boolean
        Get
            Return mblnEnableRightClickNet
        End Get
        Set(ByVal Value As Boolean)
            mblnEnableRightClickNet = Value
            ' Net mode swaps the editable right entry for the net label in the same slot;
            ' RightVolume still reads numRightVolume.Text while it is hidden.
            If Value Then
                lblRVolumeNet.Show()
                numRightVolume.Hide()
            Else
                lblRVolumeNet.Hide()
                numRightVolume.Show()
            End If
        End Set
    End Property

    Public Property RightClickFixedPriceType() As PriceType
        Get
            Return meRightClickFixedPriceType
        End Get
        Set(ByVal value As PriceType)
            meRightClickFixedPriceType = value
        End Set
    End Property

    Public Property LeftVolume() As Integer
        Get
            ' CType from the text throws InvalidCastException when the text is empty or not
            ' numeric, so callers get an exception rather than zero.
            Return CType(numLeftVolume.Text, Integer)
        End Get
        Set(ByVal Value As Integer)
            numLeftVolume.Text = CStr(Value)
        End Set
    End Property

    Public Property RightVolume() As Integer
        Get
            Return CInt(numRightVolume.Text)
        End Get
        Set(ByVal Value As Integer)
            numRightVolume.Text = CStr(Value)
        End Set
    End Property

    Public Property MaxShow() As Integer
        Get
            Return MaxShowBar.MaxShow
        End Get
        Set(ByVal value As Integer)
            MaxShowBar.MaxShow = value
        End Set
    End Property

    Public Sub SetCurrentVolume(ByVal piVolume As Integer)
        ' Writes into the right entry only when RIGHT is current; any other value of
        ' CurrentVolume, including LEFT, writes the left entry.
        If CurrentVolume = CurrentVolumeType.RIGHT Then
            numRightVolume.Text = piVolume.ToString
        Else
            numLeftVolume.Text = piVolume.ToString
        End If
    End Sub

    Public ReadOnly Property PriceType() As PriceType
        Get
            Return mePriceType
        End Get
    End Property

    Public ReadOnly Property IsTrail() As Boolean
        Get
            Return mblnIsTrail
        End Get
    End Property

    Public ReadOnly Property IsGTC() As Boolean
        Get
            Return mblnIsGTC
        End Get
    End Property
    Public ReadOnly Property IsMaxShow() As Boolean
        Get
            Return mblnIsMaxShow
        End Get
    End Property
    Public Property SeparateOrderTypes() As ScreenOrderType
        Get
            Return meScreenOrderType
        End Get
        Set(ByVal Value As ScreenOrderType)
            ' Guarded by a change check: rebuilding the price type tabs, refreshing the toolbar
            ' and Reset(False) run only when a different value is assigned, so re-assigning the
            ' same type leaves the screen untouched.
            If meScreenOrderType <> Value Then
                'SET SCREEN ORDER TYPE
                meScreenOrderType = Value
                CreatePriceTypeTabs()
                'SET DEFAULT ORDER TYPE
                UpdateOrderToolbarDisplay("", False)
                Call Reset(False)
            End If
        End Set
    End Property

    Public Property OrderToolbar() As OrderToolbarType
        Get
            Return meOrderToolbar
        End Get
        Set(ByVal Value As OrderToolbarType)
            ' Same change check as SeparateOrderTypes: the toolbar refresh and Reset(False) run
            ' only for a new toolbar type.
            If meOrderToolbar <> Value Then
                meOrderToolbar = Value
                UpdateOrderToolbarDisplay("", False)
                Call Reset(False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes through the auto-OCO bar's limit distance; Nothing means that bar has no distance
    ''' set.
    ''' </summary>
    Public ReadOnly Property AOCOLimitDistance() As Price?
        Get
            Return AutoOCOBar.LimitDistance
        End Get
    End Property

    Public ReadOnly Property AOCOStopDistance() As Price?
        Get
            Return AutoOCOBar.StopDistance
        End Get
    End Property

    Public ReadOnly Property AOCOTrailDistance() As Price?
        Get
            Return AutoOCOBar.TrailDistance
        End Get
    End Property

    Public ReadOnly Property StopLimitDistance() As Price?
        Get
            Return StopLimitBar.LimitDistance
        End Get
    End Property

    Public Property ShowPull() As Boolean
        Get
            Return mblnShowPull
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change triggers UpdateDisplay, which sets pnlPull to 32 pixels wide when
            ' shown and 0 when hidden.
            If mblnShowPull <> Value Then
                mblnShowPull = Value
                UpdateDisplay()
            End If
        End Set
    End Property

    Public Property OCOOrdersEnabled() As Boolean
        Get
            Return mblnOCOOrdersEnabled
        End Get
        Set(ByVal Value As Boolean)
            mblnOCOOrdersEnabled = Value
            ' The flag is stored before the dropdown is shown or hidden, so the getter matches the
            ' visible state.
            If Value Then
                ddcbOCOs.Show()
            Else
                ddcbOCOs.Hide()
            End If
        End Set
    End Property

    Public Property TrailEnabled() As Boolean
        Get
            Return mblnTrailEnabled
        End Get
        Set(ByVal value As Boolean)
            mblnTrailEnabled = value
            If value Then
                bcbTrail.Show()
            Else
                bcbTrail.Hide()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Deregisters first, so calling Init again with a new position does not leave handlers
    ''' attached to the previous one. The three bars then get the same position before events are
    ''' re-registered. Exceptions are traced and not rethrown, so a failure can leave the control
    ''' partly initialised.
    ''' </summary>
    Public Sub Init(ByVal poContractPosition As ContractPosition)
        Try
            'DEREGISTER CONTRACTPOSITION EVENT
            DeregisterContractPositionEvents()

            numLeftVolume.HighlightOnFocus = True
            numRightVolume.HighlightOnFocus = True

            moContractPosition = poContractPosition
            OCOBar.Init(moContractPosition)
            AutoOCOBar.Init(moContractPosition)
            StopLimitBar.Init(moContractPosition)
            'DEREGISTER/REGISTER POLICY EVENTS
            RegisterContractPositionEvents()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Gives the current entry's panel TabIndex 0 and the shared picker, and sets the other entry's
    ''' picker to Nothing so only one entry is bound at a time. For example, when the right entry is
    ''' focused, pnlRightClick gets TabIndex 0 and numRightVolume gets the picker.
    ''' </summary>
    Private Sub UpdateCurrentVolume()
        Try
            Me.numLeftVolume.SuspendLayout()
            Me.numRightVolume.SuspendLayout()

            Select Case meCurrentVolume
                Case CurrentVolumeType.RIGHT
                    pnlLeftClick.TabIndex = 1
                    pnlRightClick.TabIndex = 0
                    numRightVolume.NumPickerBar = moNumPickerBar
                    numLeftVolume.NumPickerBar = Nothing

                Case CurrentVolumeType.LEFT
                    pnlLeftClick.TabIndex = 0
                    pnlRightClick.TabIndex = 1
                    numLeftVolume.NumPickerBar = moNumPickerBar
                    numRightVolume.NumPickerBar = Nothing

            End Select

            Me.numLeftVolume.ResumeLayout()
            Me.numRightVolume.ResumeLayout()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub ResetDefaultLeftVolume()
        ' Goes through the LeftVolume setter, so the default is written back into the left entry's
        ' text.
        LeftVolume = miDefaultLeftVolume
    End Sub

    Public Sub SetFocus()
        Try
            ' Focus goes to whichever entry is current, so the control keeps its last-used side
            ' when it regains focus.
            If meCurrentVolume = CurrentVolumeType.RIGHT Then
                numRightVolume.Focus()
            Else
                numLeftVolume.Focus()
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("VolumeButtons.SetFocus(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub VolumeButtons_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Call SetFocus()
    End Sub

    ''' <summary>
    ''' The base load runs first, then layout is suspended while handlers, role, images, fonts,
    ''' sizes and limits are set up. ResumeLayout(False) sits outside the Try, so layout resumes
    ''' even if setup throws.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        SuspendLayout()
        Try
            AddHandlers()
            'IS THIS SCREEN CONTROLLED IN A TRADING ROLE
            'OR A QUEUE ORDERS ONLY ROLE
            If Not GlobalCore Is Nothing AndAlso GlobalCore.Host.UserData.InRoleQueueOrders AndAlso Not GlobalCore.Host.UserData.InRoleTrading Then
                mblnQueueOrdersOnly = True
            End If

            ' The flatten and reverse icons show a pull variant when the system templates also
            ' pull orders on flatten or reverse.
            If OrderTemplateManager.Instance.SystemTemplates.FlattenPositionTemplate.PullOnFlatten Then
                bbFlatten.ImageResource = PngResource.HIBERNATE_ACTION_FLATTEN_PULL
            Else
                bbFlatten.ImageResource = PngResource.HIBERNATE_ACTION_FLATTEN
            End If

            If OrderTemplateManager.Instance.SystemTemplates.ReversePositionTemplate.PullOnReverse Then
                bbReverse.ImageResource = PngResource.HIBERNATE_ACTION_REVERSE_PULL
            Else
                bbReverse.ImageResource = PngResource.HIBERNATE_ACTION_REVERSE
            End If

            With bcbTrail
                .ImageResource = PngResource.HIBERNATE_MOD_TRAIL
                .DynamicImageMode = DynamicImageMode.None
            End With

            With bcbMX
                .ImageResource = PngResource.HIBERNATE_MOD_MAXSHOW_VOLUME
                .DynamicImageMode = DynamicImageMode.None
            End With

            With bcbGTC
                .ImageResource = PngResource.HIBERNATE_MOD_GTC
                .DynamicImageMode = DynamicImageMode.None
            End With

            With bcbAlert
                .ImageResource = PngResource.HIBERNATE_MOD_ALERT
                .DynamicImageMode = DynamicImageMode.None
            End With

            With bcbAlertAutoReset
                .ImageResource = PngResource.HIBERNATE_MOD_ALERT_AUTORESET
                .DynamicImageMode = DynamicImageMode.None
            End With

            With bcbAlertGTC
                .ImageResource = PngResource.HIBERNATE_MOD_ALERT_GOODTILLCANCEL
                .DynamicImageMode = DynamicImageMode.None
            End With


            bbPull.ImageResource = PngResource.HIBERNATE_ACTION_PULL
            bcbOrderTypeTemplates.ImageResource = PngResource.HIBERNATE_TEMPLATE_NAVIGATOR_RIGHT
            bcbOrderTypeTemplates.DynamicImageMode = DynamicImageMode.ChangeDefault
            ' One 9-point font in the control's own family is shared by the edit-template button
            ' and the template dropdown.
            Dim loTagFont As System.Drawing.Font = New System.Drawing.Font(Me.Font.FontFamily, 9)
            bbEditTemplate.Font = loTagFont
            ddTemplates.Font = loTagFont
            numLeftVolume.Width = DEF_PriceWidth
            numRightVolume.Width = DEF_PriceWidth
            lblRVolumeNet.Width = DEF_PriceWidth

            ' A default Activation is built only once the position is loaded; otherwise
            ' moActivation keeps whatever value it already had.
            If IsLoaded Then
                moActivation = New APIPlus.Activation(moContractPosition.Market)
            End If
            ' The activation panel starts collapsed at zero height.
            pnlActivation.Height = 0

            'BBID 5715
            'SET BUTTON MAX VALUE=99999 TO RESOLVE PROBLEM WITH MAX VOLUME = 9999
            With numLeftVolume
                .TextAlign = HorizontalAlignment.Right
                .Maximum = 99999
                ' A minimum of 0 keeps both entries from accepting negative volumes.
                .Minimum = 0
            End With

            With numRightVolume
                .TextAlign = HorizontalAlignment.Right
                .Maximum = 99999
                .Minimum = 0
            End With

            ' Registration happens here as well as in Init, after the widgets are configured.
            RegisterContractPositionEvents()
            SetFocus()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Only ever enlarges the control. Each dimension is raised to its minimum and never shrunk.
    ''' For example, a 150x80 control with minimums 200x60 becomes 200x80 and then gets a display
    ''' update.
    ''' </summary>
    Private Sub VolumeButtons_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim loHeight As Integer
        Dim loWidth As Integer
        Dim lblnSizeChanged As Boolean
        Try
            loHeight = MinHeight()
            loWidth = MinWidth()
            If Me.Width < loWidth Then
                lblnSizeChanged = True
            End If
            If Me.Height < loHeight Then
                lblnSizeChanged = True
            End If
            If lblnSizeChanged Then
                Me.Size = New Size(Math.Max(Me.Width, loWidth), Math.Max(Me.Height, loHeight))
                UpdateDisplay()
            End If
        Catch ex As Exception
            Trace.WriteLine("VolumeButtons::Resize Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub VolumeButtons_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Call UpdateDisplay()
    End Sub

    Private Sub numLeftVolume_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        meCurrentVolume = CurrentVolumeType.LEFT
        Call UpdateCurrentVolume()
    End Sub

    Private Sub numLeftVolume_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Call UpdateDisplay()
    End Sub

    Private Sub numLeftVolume_TextChanged()
        ' Keeps the auto-OCO bar's volume in step with the left entry's numeric value.
        AutoOCOBar.Volume = Convert.ToInt32(Me.numLeftVolume.Value.Value)
    End Sub

    Private Sub UpdateDisplay()
        Try
            ' Skips all layout work while a display update is being batched or before the control
            ' is initialised.
            If Not mblnBeginDisplayUpdate AndAlso mblnInitialized Then

                Dim liWidth As Integer

                'WE MUST CREATE A GRAPHICS INATANCE, BECAUSE PARENT CONTROL NOT INITIALIZED.
                Using loGr As Graphics = CreateGraphics()
                    ' Measures five digits so the entry fields fit the 99999 maximum set in
                    ' OnLoad; a measured width of 34.6 gives Int(35.6) = 35 pixels.
                    Dim loSizeF As SizeF = loGr.MeasureString("88888", Me.Font)
                    loGr.Dispose()
                    liWidth = Int(loSizeF.Width + 1)
                End Using


                ' Each size is assigned only when it differs, which avoids triggering further
                ' size-changed handling and layout passes.
                If numLeftVolume.TextFieldWidth <> liWidth Then
                    numLeftVolume.TextFieldWidth = liWidth
                End If

                If numRightVolume.TextFieldWidth <> liWidth Then
                    numRightVolume.TextFieldWidth = liWidth
                End If

                If lblRVolumeNet.Width <> liWidth Then
                    lblRVolumeNet.Width = liWidth
                End If

                ' The bar height is the entry height plus the panel's top and bottom padding; a
                ' 20-pixel entry with 2 pixels of padding on each side gives 24.
                Dim liBarHeight As Integer = numLeftVolume.Height + pnlLeftClick.DockPadding.Top + pnlLeftClick.DockPadding.Bottom
                'Set volume bar height
                If pnlLeftClick.Height <> liBarHeight Then
                    pnlLeftClick.Height = numLeftVolume.Height + pnlLeftClick.DockPadding.Top + pnlLeftClick.DockPadding.Bottom
                End If

                If pnlRightClick.Height <> liBarHeight Then
                    pnlRightClick.Height = numRightVolume.Height + pnlRightClick.DockPadding.Top + pnlRightClick.DockPadding.Bottom
                End If

                If ShowPull Then
                    If pnlPull.Width <> 32 Then
                        pnlPull.Width = 32
                    End If
                Else
                    If pnlPull.Width <> 0 Then
                        pnlPull.Width = 0
                    End If
                End If

                ' The parameters panel is anchored at the pull panel's right edge and below the
                ' order switches, so hiding the pull panel moves it 32 pixels left.
                Dim loPoint As New Point(pnlPull.Right, pnlOrderSwitches.Bottom)
                If Not pnlOrderTypeParams.Location.Equals(loPoint) Then
                    pnlOrderTypeParams.Location = loPoint
                End If

                'INVOKE EVEN IF NOT CHANGED
                UpdateOrderToolbarDisplay("", False)
                SetMinSize()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")

        End Try
    End Sub

    Private Sub numRightVolume_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        meCurrentVolume = CurrentVolumeType.RIGHT
        Call UpdateCurrentVolume()
    End Sub

    Private Sub Modifier_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbMX.CheckedChanged
        ' Re-applies the order type with every current setting, so the new MaxShow state is
        ' combined with the unchanged trail, GTC, alert, link, activation and MOC values.
        Call SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)
    End Sub

    Private Sub ddcbOCOs_CheckedChanged(poDropDownItem As DropDownItem)
        ' The dropdown item's Tag holds the link as an integer. When the OCO dropdown is checked,
        ' that link is applied; when it is unchecked, 0 is passed as the link.
        Dim leOrderlink As OrderLink = CType(poDropDownItem.Tag, Integer)
        If ddcbOCOs.Checked Then
            Call SetOrderType(mePriceType, bcbTrail.Checked, leOrderlink, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)
        Else
            Call SetOrderType(mePriceType, bcbTrail.Checked, 0, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)
        End If
    End Sub

#End Region

End Class
