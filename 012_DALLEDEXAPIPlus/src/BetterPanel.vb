''' <summary>
''' Draws a panel that paints itself when BorderStyle is None: it clears the whole surface, fills an
''' inset rectangle and outlines it, with optional hover colours. AllowActiveMode turns on hover
''' tracking. The mouse handlers then move mButtonState between Normal and Over and repaint, and
''' PaintPanel picks the pen and brush from that state. Active mode can only stay on while
''' BorderStyle is None, so BorderStyle has to be set before AllowActiveMode. Every property setter
''' throws when called from a thread other than the one that owns the control.
''' </summary>
Public Class BetterPanel

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub

#Region "DefaultProperties"

  ''' <summary>
  ''' Only Normal and Over are assigned here, and PaintPanel reads the value only while active mode
  ''' is on.
  ''' </summary>
  Private mButtonState As ButtonState = ButtonState.Normal
  Private moOverBackColor As Color = Color.FromArgb(182, 189, 210)
  Private moBorderActiveColor As Color = Color.DarkBlue
  Private moBorderColor As Color = Color.FromArgb(128, 128, 128)
  Private mblnAllowActiveMode As Boolean = False
  Private mblnBorderInside As Boolean = False
  ''' <summary>
  ''' Inset used by PaintPanel; it defaults to 0.
  ''' </summary>
  Private miBorderPadding As Integer

#End Region

#Region " Public Property Wrappers "

  Public Overloads Property BorderStyle() As BorderStyle
    Get
      Return MyBase.BorderStyle
    End Get
    Set(ByVal value As System.Windows.Forms.BorderStyle)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      ' Any border style other than None is painted by the base class, which ignores hover
      ' colours, so hover mode is switched off.
      If value <> Windows.Forms.BorderStyle.None Then
        mblnAllowActiveMode = False
      End If
      MyBase.BorderStyle = value
    End Set
  End Property

  Public Property BackColor_Over() As Color
    Get
      Return moOverBackColor
    End Get
    Set(ByVal value As Color)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      moOverBackColor = value
    End Set
  End Property

  Public Property BorderColor_Active() As Color
    Get
      Return moBorderActiveColor
    End Get
    Set(ByVal value As Color)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      moBorderActiveColor = value
    End Set
  End Property

  Public Property BorderColor() As Color
    Get
      Return moBorderColor
    End Get
    Set(ByVal value As Color)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      moBorderColor = value
    End Set
  End Property

  Public Property AllowActiveMode() As Boolean
    Get
      Return mblnAllowActiveMode
    End Get
    Set(ByVal value As Boolean)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      ' A True value is kept only while BorderStyle is None, so setting this before clearing
      ' BorderStyle leaves it False.
      If Me.BorderStyle = Windows.Forms.BorderStyle.None Then
        mblnAllowActiveMode = value
      Else
        mblnAllowActiveMode = False
      End If
    End Set
  End Property

  Public Property BorderPadding() As Integer
    Get
      Return miBorderPadding
    End Get
    Set(ByVal value As Integer)
      If Me.InvokeRequired Then Throw New System.ApplicationException("**** NOT ON GUI THREAD. ****")
      miBorderPadding = value
    End Set
  End Property

#End Region

#Region " Mouse and Keyboard Events "

  Protected Overrides Sub OnMouseEnter(ByVal eventargs As System.EventArgs)
    If mblnAllowActiveMode Then
      mButtonState = ButtonState.Over
      Refresh()
    End If
    MyBase.OnMouseEnter(eventargs)
  End Sub

  Protected Overrides Sub OnMouseLeave(ByVal eventargs As System.EventArgs)
    If mblnAllowActiveMode Then
      mButtonState = ButtonState.Normal
      Refresh()
    End If
    MyBase.OnMouseLeave(eventargs)
  End Sub

  Protected Overrides Sub OnMouseMove(ByVal mevent As System.Windows.Forms.MouseEventArgs)
    If mblnAllowActiveMode Then
      If mevent.X < Width And mevent.Y < Height And mevent.X >= 0 And mevent.Y >= 0 Then
        mButtonState = ButtonState.Over
      Else
        mButtonState = ButtonState.Normal
      End If
      ' Refresh repaints synchronously on every move while active mode is on, even when the state
      ' has not changed.
      Refresh()
    End If
    MyBase.OnMouseMove(mevent)
  End Sub

  Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
    If mblnAllowActiveMode Then
      ' Release puts the state back to Over; a following move outside the bounds resets it to
      ' Normal.
      mButtonState = ButtonState.Over
      Refresh()
    End If
    MyBase.OnMouseUp(mevent)
  End Sub

#End Region

#Region " Paint Events"

  Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
    'if this is a 3d border use base.  Otherwise,
    'the borderstyle is set to flat in the designer
    If Me.BorderStyle <> BorderStyle.None Then
      MyBase.OnPaint(pevent)
    Else
      ' With no border style the panel draws everything itself, including the background outside
      ' the inset rectangle.
      PaintPanel(pevent.Graphics)
    End If
  End Sub

  Private Sub PaintPanel(ByVal poGraphics As Graphics)

    Dim moRectangle As Rectangle
    Dim moBrush As Brush
    Dim moPen As Pen = Nothing

    ' Example: padding 3 and width 100 give x 2 and width 95, so the outline runs from x 2 to x 97
    ' and leaves two pixels on each side; padding 0 starts the rectangle at -1, outside the
    ' visible area.
    moRectangle = New Rectangle(miBorderPadding - 1, miBorderPadding - 1, Me.Width - (2 * miBorderPadding - 1), Me.Height - (2 * miBorderPadding - 1))

    If mblnAllowActiveMode Then
      Select Case mButtonState
        Case ButtonState.Normal
          moPen = New Pen(moBorderColor)
          moBrush = New SolidBrush(BackColor)
        Case Else
          moPen = New Pen(moBorderActiveColor)
          moBrush = New SolidBrush(moOverBackColor)
      End Select
    Else
      moPen = New Pen(moBorderColor)
      moBrush = New SolidBrush(BackColor)
    End If

    ' The whole surface is cleared first with the theme's flat-style colour, or the system control
    ' colour, so the inset border area shows that colour.
    If Theme.HasInstance Then
      poGraphics.Clear(Theme.Instance.Styles.FlatStyleDisplay.BackColor)
    Else
      poGraphics.Clear(System.Drawing.SystemColors.Control)
    End If

    poGraphics.FillRectangle(moBrush, moRectangle)

    If Not moPen Is Nothing Then poGraphics.DrawRectangle(moPen, moRectangle)


    ' Pen and brush are created fresh on every paint and disposed here after drawing.
    If Not moPen Is Nothing Then moPen.Dispose()
    If Not moBrush Is Nothing Then moBrush.Dispose()

  End Sub

  Protected Overrides Sub OnResize(ByVal eventargs As System.EventArgs)
    MyBase.OnResize(eventargs)
    ' The inset rectangle depends on the current size, so a resize repaints the whole panel.
    Invalidate()
  End Sub

#End Region

End Class
