' Makes a radio button into a flat, button-looking toggle whose image and text are drawn by
' Draw.DrawButtonImageAndText. The mouse handlers keep mButtonState as Normal, Over or Pushed and
' invalidate only when it changes. The drawing routine receives the control and can read that
' state, the colours, the border width, the image and the text through the IButtonThemeable
' members. The text shown is TextChecked while the button is checked, if it is set, and Text
' otherwise; the image comes from Resources.GetImage. The colour setters store values without
' repainting, so a change shows on the next paint.
Imports System.Drawing.Imaging
Imports System.Security.Permissions
Imports System.Windows.Forms.Design
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Public Class BetterRadioButton2
  Inherits RadioButton
  Implements IButtonThemeable

  Private mblnOverrideGlobalFlatStyle As Boolean = False

  ''' <summary>
  ''' Styles are applied at layout time, and then FlatStyle and Appearance are forced to Flat and
  ''' Button, replacing whatever those two properties held before.
  ''' </summary>
  Protected Overrides Sub InitLayout()
    MyBase.InitLayout()

    Me.SetStyle(ControlStyles.UserPaint, True)
    Me.SetStyle(ControlStyles.ResizeRedraw, True)
    Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)


    'Do not set the selectable flag because it draws focus when clicked.
    Me.SetStyle(ControlStyles.Selectable, False)

    Me.UpdateStyles()

    Me.FlatStyle = Windows.Forms.FlatStyle.Flat
    Me.Appearance = Windows.Forms.Appearance.Button

  End Sub

  <DefaultValue(False)> Public Property OverrideGlobalFlatStyle() As Boolean
    Get
      Return mblnOverrideGlobalFlatStyle
    End Get
    Set(ByVal value As Boolean)
      mblnOverrideGlobalFlatStyle = value
      Me.Invalidate()
    End Set
  End Property

#Region " Background Image "

  Private moBackgroundImage As System.Drawing.Image

  Public Overrides Property BackgroundImage As System.Drawing.Image
    Get
      Return MyBase.BackgroundImage
    End Get
    Set(ByVal value As System.Drawing.Image)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      MyBase.BackgroundImage = value
      Me.Invalidate()
    End Set
  End Property

#End Region

#Region " Text "

  Private mstrCheckedText As String
  <DefaultValue("")> Public Property TextChecked() As String
    Get
      Return mstrCheckedText
    End Get
    Set(ByVal value As String)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      mstrCheckedText = value
      Me.Invalidate()
    End Set
  End Property

#End Region

#Region " Mouse and Keyboard Events "

  Private mButtonState As ButtonState = ButtonState.Normal

  ''' <summary>
  ''' The check avoids a repaint when the control is already marked as pushed.
  ''' </summary>
  Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
    If Not mButtonState.Equals(ButtonState.Pushed) Then
      mButtonState = ButtonState.Pushed
      Me.Invalidate()
    End If
    MyBase.OnMouseDown(mevent)
  End Sub

  Protected Overrides Sub OnMouseEnter(ByVal eventargs As System.EventArgs)
    If Not mButtonState.Equals(ButtonState.Over) Then
      mButtonState = ButtonState.Over
      Me.Invalidate()
    End If
    MyBase.OnMouseEnter(eventargs)
  End Sub

  Protected Overrides Sub OnMouseLeave(ByVal eventargs As System.EventArgs)
    If Not mButtonState.Equals(ButtonState.Normal) Then
      mButtonState = ButtonState.Normal
      Me.Invalidate()
    End If
    MyBase.OnMouseLeave(eventargs)
  End Sub

  Protected Overrides Sub OnMouseMove(ByVal mevent As System.Windows.Forms.MouseEventArgs)
    Dim moNewButtonState As ButtonState = ButtonState.Normal
    ' Outside the client area the state becomes Normal.
    If mevent.X < Width And mevent.Y < Height And mevent.X >= 0 And mevent.Y >= 0 Then
      If mevent.Button = MouseButtons.None Then
        moNewButtonState = ButtonState.Over
      Else
        moNewButtonState = ButtonState.Pushed
      End If
    Else
      moNewButtonState = ButtonState.Normal
    End If

    If Not mButtonState.Equals(moNewButtonState) Then
      mButtonState = moNewButtonState
      Invalidate()
    End If

    MyBase.OnMouseMove(mevent)
  End Sub

  Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
    ' Release sets Over regardless of pointer position; a later move outside the control resets it
    ' to Normal.
    If Not mButtonState.Equals(ButtonState.Over) Then
      mButtonState = ButtonState.Over
      Invalidate()
    End If
    MyBase.OnMouseUp(mevent)
  End Sub

#End Region

#Region " Paint Events Custom Theming "

  Private mblnTargetReplaceColor As Boolean = False
  Private moBackColorDynamic As Color = Color.Empty

  Public Overrides Property BackColor() As Color Implements IButtonThemeable.BackColor
    Get
      Return MyBase.BackColor
    End Get
    Set(ByVal value As Color)
      MyBase.BackColor = value
    End Set
  End Property

  Public Overrides Property ForeColor() As Color Implements IButtonThemeable.ForeColor
    Get
      Return MyBase.ForeColor
    End Get
    Set(ByVal value As Color)
      MyBase.ForeColor = value
    End Set
  End Property

  ''' <summary>
  ''' TargetReplaceColor and BackColorDynamic are only stored; setting them does not trigger a
  ''' repaint.
  ''' </summary>
  Public Property TargetReplaceColor() As Boolean Implements IButtonThemeable.TargetReplaceColor
    Get
      Return mblnTargetReplaceColor
    End Get
    Set(ByVal value As Boolean)
      mblnTargetReplaceColor = value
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

  Private moMouseDownBackcolor As Color = Color.FromArgb(133, 146, 181)
  Private moMouseOverBackcolor As Color = Color.FromArgb(182, 189, 210)
  Private moBorderColor As Color = Color.FromArgb(128, 128, 128)
  Private moBackgroundCheckedColor As Color = Color.FromArgb(221, 221, 248)
  ''' <summary>
  ''' Initialised once from ForeColor during construction; later ForeColor changes do not update it.
  ''' </summary>
  Private moCheckedForeColor As Color = ForeColor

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

  Public Property BorderColor() As Color Implements IButtonThemeable.BorderColor
    Get
      Return moBorderColor
    End Get
    Set(ByVal value As Color)
      moBorderColor = value
    End Set
  End Property

  ''' <summary>
  ''' Unlike the other colour properties, it implements no IButtonThemeable member.
  ''' </summary>
  Public Property CheckedBackColor() As Color
    Get
      Return moBackgroundCheckedColor
    End Get
    Set(ByVal value As Color)
      moBackgroundCheckedColor = value
    End Set
  End Property

  Public Property CheckedForeColor() As Color Implements IButtonThemeable.CheckedForeColor
    Get
      Return moCheckedForeColor
    End Get
    Set(ByVal value As Color)
      moCheckedForeColor = value
    End Set
  End Property

  Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
    ' The base paint runs first, then the themed routine draws over it and receives
    ' OverrideGlobalFlatStyle.
    MyBase.OnPaint(pevent)
    Draw.DrawButtonImageAndText(pevent, Me, OverrideGlobalFlatStyle)

  End Sub

#End Region

#Region " Image Functionallity "

  ''' <summary>
  ''' Example, 80x24 while pushed: rect is (1,1,78,22) and pressrect is (2,1,78,22), shifting
  ''' pressed content one pixel right; in any other state both are equal.
  ''' </summary>
  Public Sub GetImageRect(ByRef rect As Drawing.Rectangle, ByRef pressrect As Drawing.Rectangle)
    If mButtonState = ButtonState.Pushed Then
      pressrect = New Rectangle(2, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
    Else
      pressrect = New Rectangle(1, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
    End If
    rect = New Rectangle(1, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
  End Sub

  <DefaultValue(False)> Public Property AllowWrap() As Boolean Implements IButtonThemeable.AllowWrap
    Get
      Return mblnAllowWrap
    End Get
    Set(ByVal value As Boolean)
      mblnAllowWrap = value
    End Set
  End Property
  Private mblnAllowWrap As Boolean = False

  <Browsable(False)> Private ReadOnly Property IButtonThemeable_BackgroundImage() As Image Implements IButtonThemeable.BackgroundImage
    Get
      Return Me.BackgroundImage
    End Get
  End Property
  <Browsable(False)> Private Shadows ReadOnly Property Image() As Image Implements IButtonThemeable.Image
    Get
      Return MyBase.Image
    End Get
  End Property
  <Browsable(False)> Private ReadOnly Property IButtonThemeable_Bounds() As System.Drawing.Rectangle Implements IButtonThemeable.Bounds
    Get
      ' Built from Location and Size, so it is the control's rectangle in its parent's
      ' coordinates.
      Return New Rectangle(Me.Location, Me.Size)
    End Get
  End Property
  <Browsable(False)> Private ReadOnly Property IButtonThemeable_IsImageLeft() As Boolean Implements IButtonThemeable.IsImageLeft
    Get
      ' True for ImageBeforeText or for any left-edge image alignment, e.g. MiddleLeft counts even
      ' with Overlay.
      Return (Me.TextImageRelation = Windows.Forms.TextImageRelation.ImageBeforeText OrElse (Me.ImageAlign = ContentAlignment.BottomLeft OrElse Me.ImageAlign = ContentAlignment.MiddleLeft OrElse Me.ImageAlign = ContentAlignment.TopLeft))
    End Get
  End Property

  Public Function GetThemeImage() As Image Implements IButtonThemeable.GetThemeImage
    Return Resources.GetImage(Me)
  End Function

  Private meDynamicMode As DynamicImageMode
  <DefaultValue(GetType(DynamicImageMode), "0")> Public Property DynamicImageMode() As DynamicImageMode Implements IButtonThemeable.DynamicImageMode
    Get
      Return meDynamicMode
    End Get
    Set(ByVal value As DynamicImageMode)
      If value <> meDynamicMode Then
        meDynamicMode = value
        Me.Invalidate()
      End If
    End Set
  End Property

  Private meImageResource As PngResource
  <DefaultValue(GetType(PngResource), "0")> Public Property ImageResource() As PngResource Implements IButtonThemeable.ImageResource
    Get
      Return meImageResource
    End Get
    Set(ByVal value As PngResource)
      If meImageResource <> value Then
        meImageResource = value
        Me.Invalidate()
      End If
    End Set
  End Property

  Private meImagecheckedResource As PngResource
  <DefaultValue(GetType(PngResource), "0")> Public Property ImageCheckedResource() As PngResource Implements IButtonThemeable.ImageCheckedResource
    Get
      Return meImagecheckedResource
    End Get
    Set(ByVal value As PngResource)
      If meImagecheckedResource <> value Then
        meImagecheckedResource = value
        Me.Invalidate()
      End If
    End Set
  End Property

  Private Property IButtonThemeable_Checked() As Boolean
    Get
      Return MyBase.Checked
    End Get
    Set(ByVal value As Boolean)
      MyBase.Checked = value
    End Set
  End Property

  Private Property IButtonThemeable_Enabled() As Boolean Implements IButtonThemeable.Enabled
    Get
      Return MyBase.Enabled
    End Get
    Set(ByVal value As Boolean)
      MyBase.Enabled = value
    End Set
  End Property

  Private meScaleMode As ImageScaleMode
  <DefaultValue(GetType(ImageScaleMode), "0")> Public Property ScaleMode() As ImageScaleMode Implements IButtonThemeable.ScaleMode
    Get
      Return meScaleMode
    End Get
    Set(ByVal value As ImageScaleMode)
      meScaleMode = value
      Me.Invalidate()
    End Set
  End Property

#End Region

  <Browsable(False)> Private ReadOnly Property IThemeable_Text() As String Implements IButtonThemeable.Text
    Get
      ' Whitespace-only TextChecked counts as unset, e.g. TextChecked " " while checked still
      ' shows Text.
      If Checked AndAlso Not String.IsNullOrWhiteSpace(mstrCheckedText) Then
        Return mstrCheckedText
      Else
        Return Me.Text

      End If
    End Get
  End Property

  <Browsable(False)> Private ReadOnly Property IButtonThemeable_Font() As Font Implements IButtonThemeable.Font
    Get
      Return MyBase.Font
    End Get
  End Property
  <Browsable(False)> Private ReadOnly Property IButtonThemeable_TextAlign() As ContentAlignment Implements IButtonThemeable.TextAlign
    Get
      Return MyBase.TextAlign
    End Get
  End Property

  Private miBorderWidth As Integer = 1
  <DefaultValue(1)> Public Property BorderWidth() As Integer Implements IButtonThemeable.BorderWidth
    Get
      Return miBorderWidth
    End Get
    Set(value As Integer)
      miBorderWidth = value
      Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Read-only, so only the mouse handlers change the state the drawing routine sees.
  ''' </summary>
  <Browsable(False)> Public ReadOnly Property ButtonState() As ButtonState Implements IButtonThemeable.ButtonState
    Get
      Return mButtonState
    End Get
  End Property

  Private meSpecialButtonType As SpecialButtonType
  <DefaultValue(GetType(SpecialButtonType), "0")> Public Property SpecialButton() As SpecialButtonType Implements IButtonThemeable.SpecialButton
    Get
      Return meSpecialButtonType
    End Get
    Set(ByVal value As SpecialButtonType)
      ' Invalidates on every assignment, even when the value is unchanged.
      meSpecialButtonType = value
      Me.Invalidate()
    End Set
  End Property

  <Browsable(False)> Private ReadOnly Property IButtonThemeable_DisplayRectangle() As Rectangle Implements IButtonThemeable.DisplayRectangle
    Get
      Return MyBase.DisplayRectangle
    End Get
  End Property
End Class
