' Hosts an order-entry strip with two volume fields, price-type tabs, order modifier toggles
' (trail, GTC, MX, alert, OCO link, activation, MOC) and auto-OCO, stop-limit and max-show bars.
' Init binds a contract position: it passes that position to the OCO, auto-OCO and stop-limit bars
' and moves event registration from the old position to the new one. Focusing a volume field makes
' it the current one, and the single shared NumPickerBar is moved to it. Every modifier change
' goes through SetOrderType with the current values, with only the changed argument replaced.
' Layout is recomputed in UpdateDisplay, and the Resize handler enforces MinWidth and MinHeight.
#Region " Imports "

Imports System.Collections.Generic
Imports System.ComponentModel

Imports DALLEDEX.API
Imports DALLEDEX.API.Interfaces
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTypeExtender
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.Message
Imports DALLEDEX.T4Screen2.My.Resources
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OrderTemplateManagement


Imports DALLEDEX.Configuration

#End Region


#Region "VolumeButtons"
Partial Public Class VolumeButtons2
    Inherits ctlCoreBase
    Implements ISettings

#Region " Group Events "


    Public Event PullOrders As PullOrdersEventHandler
    Public Event FlattenPosition As FlattenPositionEventHandler
    Public Event ReversePosition As ReversePositionEventHandler

    Public Event OrderLinkChanged As OrderLinkChangedEventHandler
    Public Event PriceTypeChanged As PriceTypeChangedEventHandler

    Public Event ActivationChanged As ActivationChangedEventHandler
    Public Event MouseUp As MouseUpEventHandler

#End Region

#Region " Private Declarations "

    ''' <summary>
    ''' Declared WithEvents so Handles clauses in this class can bind to it; assigning a new object
    ''' moves those bindings to that object.
    ''' </summary>
    Private WithEvents moOrderParameters As OrderParameterConfig

    Private WithEvents mfrmActivation As frmActivation
    Private WithEvents mfrmMOC As frmMOC
    Private WithEvents moTemplateBuilder As frmTemplateBuilder
    Private WithEvents moResizeTimer As System.Windows.Forms.Timer

#End Region

#Region " Properties "


    Public ReadOnly Property OrderParameters() As OrderParameterConfig
        Get
            Return moOrderParameters
        End Get
    End Property

    Public ReadOnly Property DefaultFontSize() As Integer Implements API.Interfaces.IControl.DefaultFontSize
        Get
            Return DEF_FONTSIZE
        End Get
    End Property

    ''' <summary>
    ''' True only when a contract position is assigned and reports Complete. OnLoad checks it before
    ''' building an Activation from the position's market.
    ''' </summary>
    Private ReadOnly Property IsLoaded() As Boolean
        Get
            Return Not moContractPosition Is Nothing AndAlso moContractPosition.Complete
        End Get
    End Property


    ''' <summary>
    ''' Write-only. Setting it calls UpdateCurrentVolume at once, so the picker attaches to
    ''' whichever volume field is current and is cleared from the other.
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

    ''' <summary>
    ''' The setter never stores the value. It passes the value to SetOrderType together with the
    ''' current price type, the trail, GTC, MX and alert check states, activation and MOC. While
    ''' mblnOrderParametersChanging is set, the assignment is ignored and the getter keeps returning
    ''' the old link.
    ''' </summary>
    Public Property Orderlink() As OrderLink
        Get
            Return meOrderlink
        End Get
        Set(ByVal Value As OrderLink)

            If Not mblnOrderParametersChanging Then
                SetOrderType(mePriceType, bcbTrail.Checked, Value, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Orderlink: only the activation argument of SetOrderType is replaced, and the
    ''' assignment is dropped while parameters are changing.
    ''' </summary>
    Public Property Activation() As Activation
        Get
            Return moActivation
        End Get
        Set(ByVal Value As Activation)
            If Not mblnOrderParametersChanging Then
                SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, Value, bcbMX.Checked, moMOC, bcbAlert.Checked)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Orderlink, with only the MOC argument replaced.
    ''' </summary>
    Public Property MOC() As MarketOnClose
        Get
            Return moMOC
        End Get
        Set(ByVal Value As MarketOnClose)
            If Not mblnOrderParametersChanging Then
                SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, moActivation, bcbMX.Checked, Value, bcbAlert.Checked)
            End If

        End Set
    End Property


    Public Property EnableRightClickVolume() As Boolean

        Get
            Return mblnEnableRightClickVolume
        End Get

        Set(ByVal Value As Boolean)
            mblnEnableRightClickVolume = Value

            ' Layout stays suspended while the right panel is shown or hidden and both panels are
            ' restacked. pnlLeftClick is sent back last, so it ends up behind pnlRightClick. The
            ' Finally block resumes layout and recalculates the minimum size even if the show or
            ' hide throws.
            Try
                Me.SuspendLayout()

                If Value Then
                    pnlRightClick.Show()
                Else
                    pnlRightClick.Hide()
                End If

                pnlRightClick.SendToBack()
                pnlLeftClick.SendToBack()
            Catch _e As Exception
                TraceException(TraceLevel.Error, _e)
            Finally
                Me.ResumeLayout()
                Me.SetMinSize()
            End Try


        End Set
    End Property

    ''' <summary>
    ''' 2019/05/13
    ''' </summary>
    Public Property EnableRightClickNet() As Boolean

        Get
            Return mblnEnableRightClickNet
        End Get

        Set(ByVal Value As Boolean)
            ' Only one of the net label and the right volume field is visible at a time; the value
            ' shown in each is left unchanged.
            mblnEnableRightClickNet = Value

            If Value Then
                Me.lblRVolumeNet.Show()
                Me.numRightVolume.Hide()
            Else
                Me.lblRVolumeNet.Hide()
                Me.numRightVolume.Show()
            End If

        End Set
    End Property

    Public Property RightClickFixedPriceType() As PriceType

        Get
            Return meRightClickFixedPriceType
        End Get

        Set(ByVal Value As PriceType)
            meRightClickFixedPriceType = Value

        End Set

    End Property


    Public Property LeftVolume() As Integer
        Get
            ' Parses the text on every read. Empty or non-numeric text makes CType throw an
            ' InvalidCastException. The setter relies on implicit Integer-to-String conversion.
            Return CType(numLeftVolume.Text, Integer)
        End Get
        Set(ByVal Value As Integer)
            numLeftVolume.Text = Value
        End Set
    End Property

    Public Property RightVolume() As Integer
        Get
            Return CType(numRightVolume.Text, Integer)
        End Get
        Set(ByVal Value As Integer)
            numRightVolume.Text = Value
        End Set
    End Property

    Public Property MaxShow() As Integer
        Get
            Return MaxShowBar.MaxShow
        End Get
        Set(ByVal Value As Integer)
            MaxShowBar.MaxShow = Value
        End Set
    End Property

    ''' <summary>
    ''' Set order volumes.
    ''' </summary>
    ''' <param name="piVolume">Volume.</param>
    Public Sub SetCurrentVolume(ByVal piVolume As Integer)

        ' Writes to whichever field last took focus. Any value other than RIGHT writes to the left
        ' field; for example, after numRightVolume got focus, SetCurrentVolume(5) sets the right
        ' field's text to "5".
        If CurrentVolume = CurrentVolumeType.RIGHT Then
            Me.numRightVolume.Text = piVolume.ToString
        Else
            Me.numLeftVolume.Text = piVolume.ToString
        End If
    End Sub

    Public ReadOnly Property PriceType() As PriceType
        Get
            Return Me.mePriceType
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
        Set(ByVal value As ScreenOrderType)
            ' Acts only on a real change. It rebuilds the price-type tabs before refreshing the
            ' toolbar, then calls Reset(False), so assigning the same value does not reset the
            ' control.
            If Not Me.meScreenOrderType = value Then
                Me.meScreenOrderType = value


                Me.CreatePriceTypeTabs()
                Me.UpdateOrderToolbarDisplay("", False)
                Me.Reset(False)

            End If
        End Set
    End Property

    Public Property OrderToolbar() As OrderToolbarType
        Get
            Return meOrderToolbar
        End Get
        Set(ByVal value As OrderToolbarType)
            ' Acts only on a real change: it refreshes the toolbar display and calls Reset(False).
            If Not Me.meOrderToolbar = value Then
                Me.meOrderToolbar = value
                Me.UpdateOrderToolbarDisplay("", False)
                Me.Reset(False)
            End If
        End Set
    End Property

    Public ReadOnly Property AOCOLimitDistance() As Price?
        Get
            ' Returned straight from AutoOCOBar on each read, with no copy held here.
            Return Me.AutoOCOBar.LimitDistance
        End Get
    End Property

    Public ReadOnly Property AOCOStopDistance() As Price?
        Get
            Return Me.AutoOCOBar.StopDistance
        End Get
    End Property
    Public ReadOnly Property AOCOTrailDistance() As Price?
        Get
            Return Me.AutoOCOBar.TrailDistance
        End Get
    End Property

    Public ReadOnly Property StopLimitDistance() As Price?
        Get
            Return Me.StopLimitBar.LimitDistance
        End Get
    End Property

    Public Property ShowPull() As Boolean
        Get
            Return mblnShowPull
        End Get
        Set(ByVal value As Boolean)
            ' Acts only on a change. UpdateDisplay then sets pnlPull to 32 or 0 pixels wide, which
            ' also moves pnlOrderTypeParams.
            If Not Me.mblnShowPull = value Then
                Me.mblnShowPull = value
                Me.UpdateDisplay()
            End If
        End Set
    End Property

    Public Property OCOOrdersEnabled() As Boolean
        Get
            Return Me.mblnOCOOrdersEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Only changes visibility. It does not call SetOrderType, so the current order link
            ' stays as it was.
            Me.mblnOCOOrdersEnabled = value
            If value Then
                Me.ddcbOCOs.Show()
            Else
                Me.ddcbOCOs.Hide()
            End If
        End Set
    End Property

    Public Property TrailEnabled() As Boolean
        Get
            Return Me.mblnTrailEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Only shows or hides the toggle. Its checked state still reaches SetOrderType through
            ' bcbTrail.Checked.
            Me.mblnTrailEnabled = value
            If value Then
                Me.bcbTrail.Show()
            Else
                Me.bcbTrail.Hide()
            End If
        End Set
    End Property

#End Region

#Region "UI Constructs"

    ''' <summary>
    ''' Initialize.
    ''' </summary>
    ''' <param name="poContractPosition"></param>
    Public Overloads Sub Init(ByVal poContractPosition As ContractPosition)
        ' Deregisters before moContractPosition is replaced, so handlers come off the old
        ' position. The child bars are then given the new position, and registration runs last. An
        ' exception is traced but not rethrown, so the control can be left with only part of these
        ' steps done.
        Try

            DeregisterContractPositionEvents()

            ' 2011/08/16
            numLeftVolume.HighlightOnFocus = True
            numRightVolume.HighlightOnFocus = True

            moContractPosition = poContractPosition


            OCOBar.Init(moContractPosition)
            AutoOCOBar.Init(moContractPosition)
            StopLimitBar.Init(moContractPosition)


            RegisterContractPositionEvents()


        Catch _e As Exception
            TraceException(TraceLevel.Error, _e)
        End Try
    End Sub

#End Region

#Region " UI Routines "


    Private Sub UpdateCurrentVolume()
        Try
            Me.numLeftVolume.SuspendLayout()
            Me.numRightVolume.SuspendLayout()


            ' The current field gets tab index 0 and the picker bar; the other field's picker is
            ' set to Nothing. Any other enum value changes nothing.
            Select Case meCurrentVolume


                Case CurrentVolumeType.RIGHT
                    Me.pnlLeftClick.TabIndex = 1
                    Me.pnlRightClick.TabIndex = 0

                    Me.numRightVolume.NumPickerBar = moNumPickerBar
                    Me.numLeftVolume.NumPickerBar = Nothing

                Case CurrentVolumeType.LEFT
                    Me.pnlLeftClick.TabIndex = 0
                    Me.pnlRightClick.TabIndex = 1


                    Me.numLeftVolume.NumPickerBar = moNumPickerBar
                    Me.numRightVolume.NumPickerBar = Nothing

            End Select

            Me.numLeftVolume.ResumeLayout()
            Me.numRightVolume.ResumeLayout()

        Catch _e As Exception
            TraceException(TraceLevel.Error, _e)
        End Try
    End Sub

    ''' <summary>
    ''' Sets left volume back to default on order pull.
    ''' </summary>
    Public Sub ResetDefaultLeftVolume()

        ' Goes through the LeftVolume setter, so the text becomes miDefaultLeftVolume.
        LeftVolume = miDefaultLeftVolume

    End Sub


    Public Sub SetFocus()

        Try
            ' Focuses the field named by meCurrentVolume. Its GotFocus handler then confirms that
            ' field as current and reattaches the picker. Exceptions are traced, not thrown.
            If meCurrentVolume = CurrentVolumeType.RIGHT Then
                numRightVolume.Focus()
            Else
                numLeftVolume.Focus()
            End If
        Catch _e As Exception
            ErrorTrace("VolumeButtons.SetFocus(), Error: {0}", _e)

        End Try

    End Sub

    Private Sub VolumeButtons_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Passes focus from the container to the active volume field.
        SetFocus()
    End Sub


#End Region

#Region " Event Code "


    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The base OnLoad runs first; layout is then suspended until the ResumeLayout(False) after
        ' the Try block, which runs even when setup throws.
        MyBase.OnLoad(e)
        Me.SuspendLayout()
        Try
            AddHandlers()

            If GlobalCore IsNot Nothing Then

                ' Queue-only mode is set only when the user has the queue-orders role but not the
                ' trading role.
                If GlobalCore.Host.UserData.InRoleQueueOrders Then
                    If Not GlobalCore.Host.UserData.InRoleTrading Then
                        ' #9341 - User is only set up to queue orders from this screen.
                        mblnQueueOrdersOnly = True
                    End If
                End If

            End If

            ' #6292
            If OrderTemplateManager.Instance.SystemTemplates.FlattenPositionTemplate.PullOnFlatten Then
                ' Flatten and reverse icons follow the system templates' pull flags, read once at
                ' load.
                bbFlatten.ImageResource = PngResource.New_Icon_Pull
            Else
                bbFlatten.ImageResource = PngResource.New_Icon_Flatten
            End If

            If OrderTemplateManager.Instance.SystemTemplates.ReversePositionTemplate.PullOnReverse Then
                bbReverse.ImageResource = PngResource.New_Icon_ReversePull
            Else
                bbReverse.ImageResource = PngResource.New_Icon_Reverse
            End If

            ' #6748
            With bcbTrail
                .ImageResource = PngResource.New_Icon_Tag
                .DynamicImageMode = DynamicImageMode.Checked
            End With

            With bcbMX
                .ImageResource = PngResource.New_Icon_Forward
                .DynamicImageMode = DynamicImageMode.Checked
            End With

            With bcbGTC
                .ImageResource = PngResource.New_Icon_GTC
                .DynamicImageMode = DynamicImageMode.Checked
            End With

            With bcbAlert
                .ImageResource = PngResource.New_Icon_AlertNotice
                .DynamicImageMode = DynamicImageMode.Checked
            End With


            With bcbAlertAutoReset
                .ImageResource = PngResource.New_Icon_AlertReset
                .DynamicImageMode = DynamicImageMode.Checked
            End With

            bbPull.ImageResource = PngResource.New_Icon_Pull

            bcbOrderTypeTemplates.ImageResource = PngResource.New_Icon_Templates
            bcbOrderTypeTemplates.DynamicImageMode = DynamicImageMode.Enabled

            ' A 9-unit font in the control's own family, shared by the template edit button and
            ' dropdown.
            Dim font2 As New Font(Me.Font.FontFamily, 9)

            Me.bbEditTemplate.Font = font2
            Me.ddTemplates.Font = font2

            ' 2010/08/31
            Me.numLeftVolume.Width = DEF_PriceWidth
            Me.numRightVolume.Width = DEF_PriceWidth
            Me.lblRVolumeNet.Width = DEF_PriceWidth


            ' An Activation is created only when the position is complete. Otherwise moActivation
            ' stays as it was and is passed to SetOrderType unchanged.
            If IsLoaded Then
                moActivation = New Activation(moContractPosition.Market)
            End If

            ' Starts the activation panel collapsed.
            pnlActivation.Height = 0

            With numLeftVolume
                .TextAlign = HorizontalAlignment.Right
                ' A range of 0 to 99999 allows at most five digits, matching the "88888" string
                ' UpdateDisplay measures for field width.
                .Maximum = 99999
                .Minimum = 0
            End With
            With numRightVolume
                .TextAlign = HorizontalAlignment.Right
                .Maximum = 99999
                .Minimum = 0
            End With

            RegisterContractPositionEvents()

            SetFocus()


        Catch _e As Exception
            TraceException(TraceLevel.Error, _e)
        End Try
        Me.ResumeLayout(False)


    End Sub

    Private Sub VolumeButtons_Resize( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs _
            )
        ' If either dimension is below its minimum, both are reset to the minimum. For example,
        ' with a 200x60 minimum, resizing to 300x40 gives 200x60, so the width shrinks too. The
        ' Size assignment raises Resize again, but then nothing is invalid, so the cycle stops.
        Try

            Dim liHeight As Integer = Me.MinHeight
            Dim liWidth As Integer = Me.MinWidth
            Dim blnInvalidSize As Boolean

            If Me.Width < liWidth Then
                blnInvalidSize = True
            End If
            If Me.Height < liHeight Then
                blnInvalidSize = True
            End If

            If blnInvalidSize Then

                Me.Size = New System.Drawing.Size(liWidth, liHeight)
                Me.UpdateDisplay()

            End If


        Catch _e As Exception
            Trace.WriteLine("VolumeButtons::Resize Error: " & _e.ToString, "Error")
        End Try
    End Sub

    Private Sub VolumeButtons_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Remeasures with the new font, then pins OrderButtons to the static DefaultFont so it
        ' does not follow this control's font.
        Me.UpdateDisplay()
        Me.OrderButtons.Font = DefaultFont
    End Sub

    Private Sub numLeftVolume_GotFocus( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs _
            )

        ' Makes the left field current and moves the picker bar to it.
        meCurrentVolume = CurrentVolumeType.LEFT
        UpdateCurrentVolume()

    End Sub
    Private Sub numLeftVolume_SizeChanged( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs _
            )
        ' Keeps row heights and the toolbar in step when the left field resizes, for example after
        ' a font change.
        UpdateDisplay()
    End Sub


    Private Sub UpdateDisplay()
        Try
            ' Does nothing until mblnInitialized is set, or while mblnBeginDisplayUpdate is set.
            If Not mblnBeginDisplayUpdate AndAlso mblnInitialized Then


                Dim liWidth As Integer
                Dim liRowHeight As Integer
                Dim lo_dlgt_right_pos As System.Drawing.Point


                Using g As System.Drawing.Graphics = Me.CreateGraphics

                    Dim stringSize As SizeF
                    ' The width of five eights in the current font gives the field width. For
                    ' example, a measured 34.6 becomes Int(35.6) = 35.
                    stringSize = g.MeasureString("88888", Me.Font)

                    g.Dispose()

                    liWidth = Int(stringSize.Width + 1)

                End Using

                ' Each value is written only when it differs. numLeftVolume_SizeChanged calls back
                ' into this method, so repeated passes make no further assignments.
                If numLeftVolume.TextFieldWidth <> liWidth Then
                    numLeftVolume.TextFieldWidth = liWidth
                End If
                If numRightVolume.TextFieldWidth <> liWidth Then
                    numRightVolume.TextFieldWidth = liWidth
                End If
                If lblRVolumeNet.Width <> liWidth Then
                    lblRVolumeNet.Width = liWidth
                End If

                ' Row height is the left field height plus the panel's top and bottom dock
                ' padding. Both panels are compared with this value, but the right panel is set
                ' from the right field's own height.
                liRowHeight = numLeftVolume.Height + (pnlLeftClick.DockPadding.Top + pnlLeftClick.DockPadding.Bottom)
                If pnlLeftClick.Height <> liRowHeight Then
                    pnlLeftClick.Height = numLeftVolume.Height + (pnlLeftClick.DockPadding.Top + pnlLeftClick.DockPadding.Bottom)
                End If

                If pnlRightClick.Height <> liRowHeight Then
                    pnlRightClick.Height = numRightVolume.Height + (pnlRightClick.DockPadding.Top + pnlRightClick.DockPadding.Bottom)
                End If

                If ShowPull Then
                    If pnlPull.Width <> 32 Then pnlPull.Width = 32
                Else
                    If pnlPull.Width <> 0 Then pnlPull.Width = 0
                End If


                ' Keeps the parameters panel at the pull panel's right edge and directly below the
                ' order switches, so hiding the pull column moves it left.
                lo_dlgt_right_pos = New System.Drawing.Point(pnlPull.Right, pnlOrderSwitches.Bottom)
                If Not pnlOrderTypeParams.Location.Equals(lo_dlgt_right_pos) Then
                    pnlOrderTypeParams.Location = lo_dlgt_right_pos
                End If

                Me.UpdateOrderToolbarDisplay("", False)

                ' 2010/08/26
                Me.SetMinSize()

            End If

        Catch _e As Exception
            TraceException(TraceLevel.Error, _e)
        End Try
    End Sub

    Private Sub numRightVolume_GotFocus( _
            ByVal sender As Object, _
            ByVal e As System.EventArgs _
            )

        ' Makes the right field current and moves the picker bar to it.
        meCurrentVolume = CurrentVolumeType.RIGHT
        UpdateCurrentVolume()

    End Sub
    Private Sub Modifier_CheckedChanged( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs _
            )

        ' Shared by the modifier toggles: it resubmits every current check state, so whichever
        ' toggle changed is picked up. Changes are ignored while parameters are changing.
        If Not mblnOrderParametersChanging Then
            SetOrderType(mePriceType, bcbTrail.Checked, meOrderlink, bcbGTC.Checked, moActivation, bcbMX.Checked, moMOC, bcbAlert.Checked)

        End If

    End Sub

    Private Sub ddcbOCOs_CheckedChanged(ByVal poDropDownItem As DropDownItem)

        ' The item's Tag must hold an OrderLink. When the dropdown ends up unchecked,
        ' OrderLink.None is used whatever item was clicked.
        Dim leOrderLink As OrderLink = CType(poDropDownItem.Tag, OrderLink)

        If Not mblnOrderParametersChanging Then
            If ddcbOCOs.Checked Then
                Me.SetOrderType(Me.mePriceType, Me.bcbTrail.Checked, leOrderLink, Me.bcbGTC.Checked, Me.moActivation, Me.bcbMX.Checked, Me.moMOC, Me.bcbAlert.Checked)
            Else
                Me.SetOrderType(Me.mePriceType, Me.bcbTrail.Checked, OrderLink.None, Me.bcbGTC.Checked, Me.moActivation, Me.bcbMX.Checked, Me.moMOC, Me.bcbAlert.Checked)
            End If
        End If

    End Sub

#End Region

End Class
#End Region
