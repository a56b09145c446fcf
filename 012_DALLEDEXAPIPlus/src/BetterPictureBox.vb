' Shows an image in a picture box, taking the picture from Resources.GetImage rather than from the
' inherited Image property. That lookup and Draw.GetImageRect read the IImageThemeable members
' (image resources, dynamic mode, scale mode, Enabled), and the setters invalidate so that the
' next paint picks up a change. OnPaint lets the base draw first, then clears with the back
' colour, or with the theme's flat-style colour when UseGlobalFlatStyle is on, and draws the image
' over it.
Imports System.Drawing.Imaging
Imports System.Security.Permissions
Imports System.Windows.Forms.Design
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Public Class BetterPictureBox
  Inherits PictureBox
  Implements IImageThemeable

  Private mblnUseGlobalFlatStyle As Boolean = False

  ''' <summary>
  ''' Styles are set at layout time so that painting is owner-drawn, double-buffered and redone on
  ''' every resize; UpdateStyles applies them.
  ''' </summary>
  Protected Overrides Sub InitLayout()
    MyBase.InitLayout()

    Me.SetStyle(ControlStyles.UserPaint, True)
    Me.SetStyle(ControlStyles.ResizeRedraw, True)
    Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

    'Do not set the selectable flag because it draws focus when clicked.
    Me.SetStyle(ControlStyles.Selectable, False)

    Me.UpdateStyles()
  End Sub

  Public Property UseGlobalFlatStyle() As Boolean
    Get
      Return mblnUseGlobalFlatStyle
    End Get
    Set(ByVal value As Boolean)
      mblnUseGlobalFlatStyle = value
      Me.Invalidate()
    End Set
  End Property

  Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
    MyBase.OnPaint(pevent)

    ' Graphics state is saved before drawing and restored in Finally, so changes made while
    ' drawing are undone even when drawing throws.
    Dim graphicsHolder As GraphicsState = pevent.Graphics.Save
    Try
      Dim moColor As Color = Me.BackColor
      Dim moForeColor As Color = Me.ForeColor

      If Theme.HasInstance AndAlso UseGlobalFlatStyle Then
        ' A transparent back colour is kept as it is, so the theme colour never covers what shows
        ' through; the fore colour is still taken from the theme.
        If Not Me.BackColor.Equals(Color.Transparent) Then
          moColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        End If
        moForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
      End If
      moForeColor = Draw.GetContrastForeColor(moForeColor, moColor, Me.Enabled)

      Using moBrush As New SolidBrush(moColor)
        ' Clearing is skipped for a transparent colour, so the background painted behind the
        ' control stays visible.
        If Not moColor.Equals(Color.Transparent) Then pevent.Graphics.Clear(moColor)

        Dim moImage As Image
        moImage = Me.GetThemeImage
        If Not moImage Is Nothing Then ' Only draw image if it has been set
          Dim moRect As Rectangle = Draw.GetImageRect(moImage, Me, Me.Bounds)
          ' CenterImage draws the picture at its natural size at the rectangle's position; every
          ' other mode draws it into the rectangle.
          If Me.ScaleMode = ImageScaleMode.CenterImage Then
            'Don't scale
            pevent.Graphics.DrawImageUnscaled(moImage, moRect)
          Else
            pevent.Graphics.DrawImage(moImage, moRect)
          End If
        End If

      End Using
    Catch ex As System.Exception
      ' Paint errors are traced at Error level and not rethrown, so the paint call returns
      ' normally.
      TraceException(TraceLevel.Error, ex, "", "")
    Finally
      pevent.Graphics.Restore(graphicsHolder)
    End Try
  End Sub

#Region " Image Functionallity "

  ''' <summary>
  ''' Returns the control's size inset by 1 pixel on each side; e.g. 50x30 gives (1,1,48,28). The
  ''' pressed rectangle is the same because nothing here tracks a pushed state.
  ''' </summary>
  Public Sub GetImageRect(ByRef rect As Drawing.Rectangle, ByRef pressrect As Drawing.Rectangle)
    rect = New Rectangle(1, 1, Me.Bounds.Width - 2, Me.Bounds.Height - 2)
    pressrect = rect
  End Sub

  <Browsable(False)> Public Shadows ReadOnly Property BackgroundImage As Image Implements IImageThemeable.BackgroundImage
    Get
      Return MyBase.BackgroundImage
    End Get
  End Property

  <Browsable(False)> Public Shadows ReadOnly Property Image As Image Implements IImageThemeable.Image
    Get
      Return MyBase.Image
    End Get
  End Property

  Public Function GetThemeImage() As Image Implements IImageThemeable.GetThemeImage
    Return Resources.GetImage(Me)
  End Function

  Private meDynamicMode As DynamicImageMode
  <DefaultValue(GetType(DynamicImageMode), "0")> Public Property DynamicImageMode() As DynamicImageMode Implements IImageThemeable.DynamicImageMode
    Get
      Return meDynamicMode
    End Get
    Set(ByVal value As DynamicImageMode)
      ' The image properties invalidate only when the value actually changes.
      If value <> meDynamicMode Then
        meDynamicMode = value
        Me.Invalidate()
      End If
    End Set
  End Property

  Private meImageResource As PngResource
  <DefaultValue(GetType(PngResource), "0")> Public Property ImageResource() As PngResource Implements IImageThemeable.ImageResource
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
  <DefaultValue(GetType(PngResource), "0")> Public Property ImageCheckedResource() As PngResource Implements IImageThemeable.ImageCheckedResource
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

  Public Property Checked() As Boolean
    Get
      ' Always reports False and discards any value assigned.
      Return False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Private Property IButtonThemeable_Enabled() As Boolean Implements IImageThemeable.Enabled
    Get
      Return MyBase.Enabled
    End Get
    Set(ByVal value As Boolean)
      MyBase.Enabled = value
    End Set
  End Property

  Private meScaleMode As ImageScaleMode
  <DefaultValue(GetType(ImageScaleMode), "0")> Public Property ScaleMode() As ImageScaleMode Implements IImageThemeable.ScaleMode
    Get
      Return meScaleMode
    End Get
    Set(ByVal value As ImageScaleMode)
      ' Unlike the image resource setters, this one invalidates even when the value is unchanged.
      meScaleMode = value
      Me.Invalidate()
    End Set
  End Property

#End Region

End Class
