' Hosts limit and stop distance inputs, each with a dollar label, plus a trailing toggle, all
' bound to one ContractPosition. Init attaches the position, and its MarketChanged event is
' subscribed only once a window handle exists, so OnLoad retries a subscription that Init could
' not make. On a market change, the handler carries each distance over as a count of price
' increments into the new market, caps both inputs at 999 increments and sizes their text fields
' to fit that cap. Dollar labels are recomputed from the distance, the market and Volume whenever
' any of those changes.
Imports DALLEDEX.APIPlus

Public Class AutoOCOBar
    Inherits ctlCoreBase

#Region " Private Variables "

    Private DEF_Width As Integer = 24
    Private DEF_Height As Integer = 24
    Private Const DEF_AOCOLIMITDIST As Integer = 5
    Private Const DEF_AOCOSTOPDIST As Integer = 5

#End Region '  Private Variables 

#Region " Events "

    Public Event MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event SuggestedSizeChanged()

#End Region '  Events 

    Private moContractPosition As ContractPosition
    ''' <summary>
    ''' Tracks whether the MarketChanged handler is attached, so it is never added twice or removed
    ''' when absent.
    ''' </summary>
    Private mbContractPositionRegistered As Boolean = False

#Region " Constructor "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.SuspendLayout()
        InitializeScreenText()
        With bbTrail
            .ImageResource = PngResource.cTrail
            .DynamicImageMode = DynamicImageMode.BlackToFore
        End With
        Me.ResumeLayout(False)
    End Sub

#End Region '  Constructor 

#Region " Properties "

    Private ReadOnly Property IsLoaded As Boolean
        Get
            Return moContractPosition IsNot Nothing AndAlso moContractPosition.Complete
        End Get
    End Property

#End Region '  Properties 

#Region " Methods "

    ''' <summary>
    ''' Detaches from the previous position before replacing it. If the handle is not yet created,
    ''' subscription waits until OnLoad.
    ''' </summary>
    Public Sub Init(ByVal poContractPosition As ContractPosition)
        DeregisterContractPositionEvents()
        moContractPosition = poContractPosition
        RegisterContractPositionEvents()
        lblLimitDollars.Text = CashDisplay(numLimit.ValueAsPrice.GetValueOrDefault())
        lblStopDollars.Text = CashDisplay(numStop.ValueAsPrice.GetValueOrDefault())
    End Sub

    Public Sub Reset()
        UpdateSize()
    End Sub

    ''' <summary>
    ''' Multiplier for the dollar labels. While it is zero, CashDisplay returns an empty string.
    ''' </summary>
    Private miVolume As Integer = 0

    Public Property LimitDistance As Price?
        Get
            Return numLimit.ValueAsPrice
        End Get
        Set(value As Price?)
            ' The market is copied to the input before the value is stored, so the value is
            ' interpreted in the position's market.
            If moContractPosition IsNot Nothing Then
                numLimit.Market = moContractPosition.Market
                lblLimitDollars.Text = CashDisplay(value.Value)
            End If
            numLimit.Value = value
        End Set
    End Property

    Public Property StopDistance As Price?
        Get
            Return numStop.ValueAsPrice
        End Get
        Set(value As Price?)
            If moContractPosition IsNot Nothing Then
                numStop.Market = moContractPosition.Market
                lblStopDollars.Text = CashDisplay(value.Value)
            End If
            numStop.Value = value
        End Set
    End Property

    Public Property IsTrailing As Boolean
        Get
            Return bbTrail.Checked
        End Get
        Set(value As Boolean)
            bbTrail.Checked = value
        End Set
    End Property

    Public Property Volume As Integer
        Get
            Return miVolume
        End Get
        Set(value As Integer)
            ' Both labels depend on the volume, so they are refreshed here even though the
            ' distances did not change.
            miVolume = value
            lblLimitDollars.Text = CashDisplay(numLimit.ValueAsPrice.GetValueOrDefault())
            lblStopDollars.Text = CashDisplay(numStop.ValueAsPrice.GetValueOrDefault())
        End Set
    End Property

    ''' <summary>
    ''' Trailing reuses the stop distance, and it is Nothing whenever the toggle is off.
    ''' </summary>
    Public ReadOnly Property TrailDistance As Price?
        Get
            If bbTrail.Checked Then
                Return StopDistance
            End If
            Return Nothing
        End Get
    End Property

#End Region ' Methods 

#Region " Private Methods "

    ''' <summary>
    ''' Resizes and raises SuggestedSizeChanged only when the computed size differs, so repeated
    ''' calls do not re-notify the host.
    ''' </summary>
    Private Sub UpdateSize()
        Dim loSize As Size = MinSize()
        Me.SuspendLayout()
        If Not Me.Size.Equals(loSize) Then
            Me.Size = loSize
            RaiseEvent SuggestedSizeChanged()
        End If
        Me.ResumeLayout()
    End Sub

    Public Function MinSize() As Size
        ' bbTrail may sit inside a nested container, so its location is mapped through screen
        ' coordinates into this control's client space. The result is the trail button's
        ' bottom-right corner.
        Dim loTrailPos As Size = New Size(Me.PointToClient(bbTrail.Parent.PointToScreen(bbTrail.Location)))
        Return New Size(loTrailPos.Width + bbTrail.Width, loTrailPos.Height + bbTrail.Height)
    End Function

#End Region ' Private Methods 

#Region " Methods "

    Private Function CashDisplay(ByVal poPrice As Price) As String
        ' Any of four conditions blanks the label: zero volume, zero price, no position, or no
        ' market.
        If miVolume <> 0 AndAlso poPrice.DecimalValue <> 0 AndAlso moContractPosition IsNot Nothing AndAlso moContractPosition.Market IsNot Nothing Then
            ' For example, if ToCash yields 12.5 per contract and the volume is 100, the label
            ' reads "$ 1,250". With a volume of 3 it reads "$ 37.5".
            Return String.Format("$ {0:#,###.##}", Price.ToCash(moContractPosition.Market, poPrice) * miVolume)
        Else
            Return ""
        End If
    End Function

#End Region '  Methods 


    Private Sub numLimit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles numLimit.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub

    Private Sub numStop_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles numStop.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub

    ''' <summary>
    ''' Only tick events are handled here, so the label follows the spinner steps.
    ''' </summary>
    Private Sub numLimit_ValueChanged() Handles numLimit.TickUp, numLimit.TickDown
        lblLimitDollars.Text = CashDisplay(numLimit.ValueAsPrice.GetValueOrDefault())
    End Sub

    Private Sub numStop_ValueChanged() Handles numStop.TickUp, numStop.TickDown
        lblStopDollars.Text = CashDisplay(numStop.ValueAsPrice.GetValueOrDefault())
    End Sub


#Region " Object Events "
    Private Sub RegisterContractPositionEvents()
        ' AddHandler is deferred until a handle exists, and the flag prevents a second
        ' subscription when both Init and OnLoad reach this point.
        If Me.IsHandleCreated AndAlso moContractPosition IsNot Nothing AndAlso Not mbContractPositionRegistered Then
            AddHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
            mbContractPositionRegistered = True
        End If
    End Sub
    Private Sub DeregisterContractPositionEvents()
        If mbContractPositionRegistered AndAlso moContractPosition IsNot Nothing Then
            RemoveHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
            mbContractPositionRegistered = False
        End If
    End Sub
#End Region

#Region " Main Event Handlers "
    Private Sub moContractPosition_MarketChanged(poCenterPrice As Price?)
        ' Hands the work to GUIInvoke with this control as the target, and the actual update runs
        ' in MarketChanged.
        GUIInvoke(Me, New ContractPosition.MarketChangedEventHandler(AddressOf MarketChanged), New Object() {poCenterPrice}, False)
    End Sub

    Private Sub MarketChanged(poCenterPrice As Price?)
        ' A notification can arrive after disposal, and touching the child controls then would
        ' fail.
        If Me.IsDisposed Then
            Return
        End If
        Try
            If moContractPosition.Market IsNot Nothing Then
                Dim liLimit As Integer = 0
                ' The current distance is captured as an increment count in the input's old
                ' market. For example, 4 ticks stays 4 ticks of the new market's increment.
                If numLimit.Market IsNot Nothing AndAlso numLimit.Value.HasValue Then
                    liLimit = Convert.ToInt32(numLimit.ValueAsPrice.Value.ToIncrements(numLimit.Market))
                End If
                ' The value is rebuilt only when the input has no market, no value, or a different
                ' market object, since IsNot compares references. An unchanged market keeps its
                ' exact value.
                If numLimit.Market Is Nothing OrElse numLimit.Value.HasValue = False OrElse numLimit.Market IsNot moContractPosition.Market Then
                    numLimit.Market = moContractPosition.Market
                    numLimit.Value = Price.FromIncrements(moContractPosition.Market, liLimit)
                End If
                Dim liStop As Integer = 0
                If numStop.Market IsNot Nothing AndAlso numStop.Value.HasValue Then
                    liStop = Convert.ToInt32(numStop.ValueAsPrice.Value.ToIncrements(numStop.Market))
                End If
                If numStop.Market Is Nothing OrElse numStop.Value.HasValue = False OrElse numStop.Market IsNot moContractPosition.Market Then
                    numStop.Market = moContractPosition.Market
                    numStop.Value = Price.FromIncrements(moContractPosition.Market, liStop)
                End If
                ' The cap of 999 increments is set on both inputs.
                numStop.Maximum = Price.FromIncrements(moContractPosition.Market, 999)
                numLimit.Maximum = Price.FromIncrements(moContractPosition.Market, 999)
                Dim g As Graphics = Me.CreateGraphics()
                ' Measures the displayed form of the 999-increment cap in the stop input's font.
                ' Both inputs get that width plus one pixel, so the widest allowed value fits.
                Dim s As SizeF = New SizeF(g.MeasureString(Price.ToDisplay(moContractPosition.Market, Price.FromIncrements(moContractPosition.Market, 999)), numStop.Font))
                g.Dispose()
                Dim px As Integer = CInt(s.Width + 1)
                numStop.TextFieldWidth = px
                numLimit.TextFieldWidth = px
            Else
                ' With no market, the values are cleared and a fixed maximum is used, because no
                ' increment size exists.
                numStop.Value = Nothing
                numLimit.Value = Nothing
                numStop.Maximum = New Price(99999)
                numLimit.Maximum = New Price(99999)
            End If

        Catch ex As Exception
            ' Errors are traced rather than rethrown, so a failed update leaves the control
            ' usable.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#Region " Theme Methods "
    Protected Sub InitializeScreenText()
        ttTips.SetToolTip(Me.lblStop, ResourceManager.GetResourceString(Me.GetType, "Stop"))
        ttTips.SetToolTip(Me.lblStopDollars, ResourceManager.GetResourceString(Me.GetType(), "Stop Dollar Amount"))
        ttTips.SetToolTip(Me.numLimit, ResourceManager.GetResourceString(Me.GetType(), "Limit Distance"))
        ttTips.SetToolTip(Me.lblLimitDollars, ResourceManager.GetResourceString(Me.GetType(), "Limit Dollar Amount"))
        ttTips.SetToolTip(Me.lblLimit, ResourceManager.GetResourceString(Me.GetType(), "Limit"))
        ttTips.SetToolTip(Me.bbTrail, ResourceManager.GetResourceString(Me.GetType(), "Trailing Order"))
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.SuspendLayout()
        ' Completes a subscription that Init skipped because no handle existed yet.
        RegisterContractPositionEvents()
        Me.ResumeLayout(False)
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' SettingType is a flag set, so the bitwise test re-themes the tooltips whenever Display
        ' is among the changed settings.
        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Display) = T4Screen2.Settings.DefaultSettings.SettingType.Display Then
            ThemeController.ApplyThemeToTip(Me.ttTips)
        End If
    End Sub
#End Region
End Class
