' Draws a flat button whose face is painted by Draw.DrawButtonImageAndText, with this control
' passed to it as an IButtonThemeable. The mouse overrides keep a private state: Normal, Pushed,
' or All (which stands for hover). Each one invalidates only when that state actually changes, so
' a repaint happens only when the look should change. Theming colors, image resources, scale mode
' and border width are stored here for that drawing code to read through the interface.
' GetImageRect supplies the inset rectangles, with the pressed one moved one pixel right.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A button control that uses images for state transitions.
''' </summary>
Public Class BetterButton2
    Inherits Button
    Implements IButtonThemeable

    Private mblnOverrideGlobalFlatStyle As Boolean = False

    Private meSpecialButtonType As SpecialButtonType = SpecialButtonType.None

    Protected Overrides Sub InitLayout()
        MyBase.InitLayout()

        ' With UserPaint, AllPaintingInWmPaint and OptimizedDoubleBuffer, painting goes into a
        ' buffer with no separate background erase. ResizeRedraw repaints the whole face after
        ' every resize.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        ' Without the Selectable style the button does not take focus when it is clicked.
        SetStyle(ControlStyles.Selectable, False)
        UpdateStyles()

        ' A flat style with a zero border stops the base Button from drawing raised edges beneath
        ' the custom drawing that OnPaint adds.
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        TextAlign = ContentAlignment.MiddleCenter
    End Sub

    <DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle() As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(ByVal value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(GetType(SpecialButtonType), "0")>
    Public Property SpecialButton() As SpecialButtonType Implements IButtonThemeable.SpecialButton
        Get
            Return meSpecialButtonType
        End Get
        Set(ByVal value As SpecialButtonType)
            meSpecialButtonType = value
            Invalidate()
        End Set
    End Property

    Public Property ToolTipText As String

    ''' <summary>
    ''' Current pointer state as read by the drawing code: Pushed while a mouse button is held
    ''' inside, All while hovering, Normal otherwise.
    ''' </summary>
    Private mButtonState As ButtonState = ButtonState.Normal

    ''' <summary>
    ''' Default pressed and hover fill colors, kept until theming assigns DownBackColor and
    ''' OverBackColor.
    ''' </summary>
    Private moMouseDownBackcolor As Color = Color.FromArgb(133, 146, 181)
    Private moMouseOverBackcolor As Color = Color.FromArgb(182, 189, 210)
    Private moBackColorDynamic As Color = Color.Empty
    Private moBorderColor As Color = Color.FromArgb(128, 128, 128)
    Private mblnTargetReplaceColor As Boolean = False

    Private meDynamicMode As DynamicImageMode = DynamicImageMode.None
    Private meImageResource As PngResource
    Private meImagecheckedResource As PngResource
    Private mblnAllowWrap As Boolean = False
    Private meScaleMode As ImageScaleMode = ImageScaleMode.Undefined
    Private miBorderWidth As Integer = 1

    ''' <summary>
    ''' The state is set before the base method raises MouseDown, so handlers already see
    ''' ButtonState as Pushed.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        If (Not mButtonState.Equals(ButtonState.Pushed)) Then
            mButtonState = ButtonState.Pushed
            Invalidate()
        End If

        MyBase.OnMouseDown(mevent)
    End Sub

    ''' <summary>
    ''' Entering the control counts as hover and sets the All state.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(ByVal eventargs As System.EventArgs)
        If (Not mButtonState.Equals(ButtonState.All)) Then
            mButtonState = ButtonState.All
            Invalidate()
        End If

        MyBase.OnMouseEnter(eventargs)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal eventargs As System.EventArgs)
        If (Not mButtonState.Equals(ButtonState.Normal)) Then
            mButtonState = ButtonState.Normal
            Invalidate()
        End If

        MyBase.OnMouseLeave(eventargs)
    End Sub

    ''' <summary>
    ''' The right and bottom edges are exclusive. With width 50 and height 20, point (50, 5) is
    ''' outside, so dragging off the edge shows Normal and dragging back in with a button held shows
    ''' Pushed again.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        Dim state As ButtonState = ButtonState.Normal

        ' Inside, a held mouse button shows Pushed and no button shows hover. Outside, the state
        ' is Normal.
        If ((mevent.X < Me.Width And mevent.Y < Me.Height) And (mevent.X >= 0 And mevent.Y >= 0)) Then
            If (mevent.Button = Windows.Forms.MouseButtons.None) Then
                state = ButtonState.All
            Else
                state = ButtonState.Pushed
            End If
        Else
            state = ButtonState.Normal
        End If

        If (Not mButtonState.Equals(state)) Then
            mButtonState = state
            Invalidate()
        End If

        MyBase.OnMouseMove(mevent)
    End Sub

    ''' <summary>
    ''' Release always returns to hover, even when the pointer is outside; the next move outside or
    ''' a MouseLeave then sets Normal.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        If (Not mButtonState.Equals(ButtonState.All)) Then
            mButtonState = ButtonState.All
            Invalidate()
        End If

        MyBase.OnMouseUp(mevent)
    End Sub

    Public Overrides Property BackColor As Color Implements IButtonThemeable.BackColor
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Public Overrides Property ForeColor As Color Implements IButtonThemeable.ForeColor
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' The color setters only store the value and do not invalidate, so a change appears at the
    ''' next repaint.
    ''' </summary>
    Public Property DownBackColor() As Color Implements IButtonThemeable.DownBackColor
        Get
            Return moMouseDownBackcolor
        End Get
        Set(ByVal value As Color)
            moMouseDownBackcolor = value
        End Set
    End Property

    Public Property OverBackColor() As Color Implements IButtonThemeable.OverBackColor
        Get
            Return moMouseOverBackcolor
        End Get
        Set(ByVal value As Color)
            moMouseOverBackcolor = value
        End Set
    End Property


    Public Property BackColorDynamic() As Color Implements IButtonThemeable.BackColorDynamic
        Get
            Return moBackColorDynamic
        End Get
        Set(ByVal value As Color)
            moBackColorDynamic = value
        End Set
    End Property

    Public Property BorderColor() As Color Implements IButtonThemeable.BorderColor
        Get
            Return moBorderColor
        End Get
        Set(ByVal value As Color)
            moBorderColor = value
        End Set
    End Property

    Public Property CheckedBackColor As Color
        Get
            Return BackColor
        End Get
        Set(value As Color)
        End Set
    End Property

    Public Property CheckedForeColor As Color Implements IButtonThemeable.CheckedForeColor
        Get
            Return ForeColor
        End Get
        Set(value As Color)
        End Set
    End Property

    Public Property TargetReplaceColor() As Boolean Implements IButtonThemeable.TargetReplaceColor
        Get
            Return mblnTargetReplaceColor
        End Get
        Set(ByVal value As Boolean)
            mblnTargetReplaceColor = value
        End Set
    End Property

    ''' <summary>
    ''' The base button paints first and the themed image and text are drawn on top of it.
    ''' </summary>
    Protected Overrides Sub OnPaint(pevent As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(pevent)
        Draw.DrawButtonImageAndText(pevent, Me, OverrideGlobalFlatStyle)
    End Sub

    ''' <summary>
    ''' Example: with bounds 40 x 20, rect is (1, 1, 38, 18), and pressrect is (2, 1, 38, 18) while
    ''' Pushed, otherwise the same as rect.
    ''' </summary>
    Public Sub GetImageRect(ByRef rect As Rectangle, ByRef pressrect As Rectangle)
        If Me.mButtonState = ButtonState.Pushed Then
            pressrect = New Rectangle(2, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
        Else
            pressrect = New Rectangle(1, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
        End If
        rect = New Rectangle(1, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
    End Sub

    ''' <summary>
    ''' This exposes a read-only view of the base image for the interface; Browsable(False) keeps
    ''' the duplicate out of the property grid.
    ''' </summary>
    <Browsable(False)> Public Overloads ReadOnly Property BackgroundImage As Image Implements IButtonThemeable.BackgroundImage
        Get
            Return MyBase.BackgroundImage
        End Get
    End Property

    <Browsable(False)> Public Overloads ReadOnly Property Image As Image Implements IButtonThemeable.Image
        Get
            Return MyBase.Image
        End Get
    End Property

    ''' <summary>
    ''' Passes the whole control to Resources.GetImage, which picks the image from its theming
    ''' properties.
    ''' </summary>
    Public Function GetThemeImage() As Image Implements IButtonThemeable.GetThemeImage
        Return Resources.GetImage(Me)
    End Function

    <DefaultValue(GetType(DynamicImageMode), "0")>
    Public Property DynamicImageMode As DynamicImageMode Implements IButtonThemeable.DynamicImageMode
        Get
            Return meDynamicMode
        End Get
        Set(value As DynamicImageMode)
            ' This repaints only when the mode actually changes; the resource setters below follow
            ' the same rule.
            If Not value = meDynamicMode Then
                meDynamicMode = value
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageResource As PngResource Implements IButtonThemeable.ImageResource
        Get
            Return meImageResource
        End Get
        Set(value As PngResource)
            If Not meImageResource = value Then
                meImageResource = value
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageCheckedResource As PngResource Implements IButtonThemeable.ImageCheckedResource
        Get
            Return meImagecheckedResource
        End Get
        Set(value As PngResource)
            If Not meImagecheckedResource = value Then
                meImagecheckedResource = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    <DefaultValue(False)>
    Public Property AllowWrap As Boolean Implements IButtonThemeable.AllowWrap
        Get
            Return mblnAllowWrap
        End Get
        Set(value As Boolean)
            mblnAllowWrap = value
        End Set
    End Property

    ''' <summary>
    ''' The private members below map interface members onto the control's own properties, so
    ''' theming code reads the live values.
    ''' </summary>
    Private Property IButtonThemeable_Enabled As Boolean Implements IButtonThemeable.Enabled
        Get
            Return Me.Enabled
        End Get
        Set(value As Boolean)
            Me.Enabled = value
        End Set
    End Property

    <DefaultValue(GetType(ImageScaleMode), "0")>
    Public Property ScaleMode As ImageScaleMode Implements IButtonThemeable.ScaleMode
        Get
            Return meScaleMode
        End Get
        Set(value As ImageScaleMode)
            meScaleMode = value
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' Built from Location and Size, so the rectangle is in the parent's coordinates rather than
    ''' the button's own.
    ''' </summary>
    <Browsable(False)> Private ReadOnly Property IButtonThemeable_Bounds() As Rectangle Implements IButtonThemeable.Bounds
        Get
            Return New Rectangle(Me.Location, Me.Size)
        End Get
    End Property

    ''' <summary>
    ''' Example: Overlay with ImageAlign MiddleLeft gives True; ImageAboveText with TopCenter gives
    ''' False.
    ''' </summary>
    <Browsable(False)> Private ReadOnly Property IButtonThemeable_IsImageLeft() As Boolean Implements IButtonThemeable.IsImageLeft
        Get
            Return (Me.TextImageRelation = Windows.Forms.TextImageRelation.ImageBeforeText OrElse (Me.ImageAlign = ContentAlignment.BottomLeft OrElse Me.ImageAlign = ContentAlignment.MiddleLeft OrElse Me.ImageAlign = ContentAlignment.TopLeft))
        End Get
    End Property

    <Browsable(False)> Private ReadOnly Property IButtonThemeable_Text() As String Implements IButtonThemeable.Text
        Get
            Return Me.Text
        End Get
    End Property

    <Browsable(False)> Private ReadOnly Property IButtonThemeable_Font() As Font Implements IButtonThemeable.Font
        Get
            Return Me.Font
        End Get
    End Property

    <Browsable(False)> Private ReadOnly Property IButtonThemeable_TextAlign() As ContentAlignment Implements IButtonThemeable.TextAlign
        Get
            Return Me.TextAlign
        End Get
    End Property

    ''' <summary>
    ''' Unlike the color properties, a border width change repaints at once.
    ''' </summary>
    <DefaultValue(1)>
    Public Property BorderWidth As Integer Implements IButtonThemeable.BorderWidth
        Get
            Return miBorderWidth
        End Get
        Set(value As Integer)
            miBorderWidth = value
            Invalidate()
        End Set
    End Property

    <Browsable(False)> Public ReadOnly Property ButtonState() As ButtonState Implements IButtonThemeable.ButtonState
        Get
            Return Me.mButtonState
        End Get
    End Property

    <Browsable(False)> Private ReadOnly Property IButtonThemeable_DisplayRectangle As Rectangle Implements IButtonThemeable.DisplayRectangle
        Get
            Return Me.DisplayRectangle
        End Get
    End Property

End Class
