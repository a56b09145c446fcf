' Draws an optional image at the left padding edge and a text string after it. The background
' comes from the theme or the control's own colors, with an optional one-pixel border. The control
' keeps its own size fitted to that content. Every change that affects layout (Image, Text,
' Padding or Size) measures with a fresh Graphics, passes it to GetMyPreferedSize and assigns the
' result to Size before invalidating, so OnPaint places the text with the same padding arithmetic.
' The Image, Text and BorderColor setters must be called on the UI thread, or they throw
' ApplicationException.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Controls.Util
''' <summary>
''' A label that can display an Image and Text plus has a border and a specifiable background color.
''' </summary>
Public Class ImageLabel2
  Inherits Control

#Region " Constructors "
  ''' <summary>
  ''' Turns on repaint on resize, transparent back colors and double buffering, so OnPaint redraws
  ''' the whole content without flicker.
  ''' </summary>
  Sub New()
    MyBase.New()

    ' Following line from control override of OnPaint.
    SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.FixedWidth Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint, True)
    DoubleBuffered = True
  End Sub
#End Region

#Region " Instance Variables "
  ''' <summary>
  ''' Set only through Image; Nothing means no image is drawn and it adds no width to the preferred
  ''' size.
  ''' </summary>
  Private moImage As Image = Nothing
  Private mstrText As String = ""
  Private moBorderColor As System.Drawing.Color = Color.Gray
  ''' <summary>
  ''' When False, OnPaint ignores BackColor, ForeColor and BorderColor and takes all three from the
  ''' theme's FlatStyleDisplay style.
  ''' </summary>
  Private mblnOverrideGlobalFlatStyle As Boolean = False
  Private mblnShowBorder As Boolean = False
#End Region
#Region " Properties "
  Public Overloads Property Image() As Image
    Get
      Image = moImage
    End Get
    Set(ByVal poValue As Image)
      If InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
      ' Compares references, so assigning the same Image object again does not resize or repaint.
      If (poValue IsNot moImage) Then
        moImage = poValue
        Using oG As System.Drawing.Graphics = CreateGraphics
          ' Adjust self size
          Size = GetMyPreferedSize(oG)
        End Using
        Invalidate()
      End If
    End Set
  End Property

  Public Overloads Overrides Property Text() As String
    Get
      Text = MyBase.Text
    End Get
    Set(ByVal Value As String)
      If InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
      MyBase.Text = Value

      ' Resizes on every assignment, even with an unchanged value, so the width always tracks the
      ' text as measured in the current Font.
      Using oG As System.Drawing.Graphics = CreateGraphics
        ' Adjust self size to make sure that "..." will be shown on the screen
        Size = GetMyPreferedSize(oG)
      End Using

      Invalidate()
    End Set
  End Property

  <DefaultValue(False)>
  Public Property OverrideGlobalFlatStyle() As Boolean
    Get
      OverrideGlobalFlatStyle = mblnOverrideGlobalFlatStyle
    End Get
    Set(ByVal Value As Boolean)
      If mblnOverrideGlobalFlatStyle.Equals(Value) = False Then
        mblnOverrideGlobalFlatStyle = Value
        Invalidate()
      End If
    End Set
  End Property

  <DefaultValue(False)>
  Public Property ShowBorder() As Boolean
    Get
      ShowBorder = mblnShowBorder
    End Get
    Set(ByVal Value As Boolean)
      If mblnShowBorder.Equals(Value) = False Then
        mblnShowBorder = Value
        Invalidate()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Used for drawing only when OverrideGlobalFlatStyle is True; otherwise the theme border color
  ''' replaces it.
  ''' </summary>
  Public Property BorderColor() As System.Drawing.Color
    Get
      BorderColor = moBorderColor
    End Get
    Set(ByVal toValue As System.Drawing.Color)
      If InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
      If (moBorderColor.Equals(toValue) = False) Then
        moBorderColor = toValue
        Invalidate()
      End If
    End Set
  End Property

#End Region

#Region " Methods "

  ''' <summary>
  ''' VB's / is floating division, so the half-sum is rounded to Int32 with banker's rounding: Left
  ''' 3 and Right 4 give 3.5, which becomes 4, while Left 1 and Right 4 give 2.5, which becomes 2.
  ''' </summary>
  Private Function GetMiddlePadding() As Int32
    Dim iPadding As Int32 = 0
    iPadding = (Padding.Left + Padding.Right) / 2
    Return iPadding
  End Function

  Protected Overrides Sub OnPaddingChanged(ByVal e As System.EventArgs)
    MyBase.OnPaddingChanged(e)

    ' Padding shifts both the image and the text, so the size is recomputed before repainting.
    Using oG As System.Drawing.Graphics = CreateGraphics
      ' Adjust self size
      Size = GetMyPreferedSize(oG)
      Invalidate()
    End Using
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    MyBase.OnPaint(e)

    Try

      Dim iOffset As Int32 = 0

      Dim oFillColor As System.Drawing.Color = BackColor
      Dim oTextColor As System.Drawing.Color = ForeColor
      Dim oBorderColor As System.Drawing.Color = moBorderColor

      ' Theme colors win unless the override is set; afterwards the text color goes through
      ' GetContrastForeColor against the chosen fill, together with Enabled, so it stays readable.
      If OverrideGlobalFlatStyle = False Then
        oFillColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        oBorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        oTextColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
      End If

      'Figure out the real forecolor that should be used to draw text
      oTextColor = oTextColor.GetContrastForeColor(oFillColor, Enabled)

      ' The border color is contrast-adjusted when a border is shown, or when the control uses its
      ' own colors and its BackColor equals the parent's.
      If ShowBorder OrElse (OverrideGlobalFlatStyle AndAlso Parent.BackColor.Equals(BackColor)) Then
        oBorderColor = oBorderColor.GetContrastForeColor(oFillColor, Enabled)
      End If

      Using oPen As System.Drawing.Pen = New System.Drawing.Pen(oBorderColor)
        Using oForeBrush As System.Drawing.SolidBrush = New System.Drawing.SolidBrush(oTextColor)
          Using oBackBrush As System.Drawing.SolidBrush = New System.Drawing.SolidBrush(oFillColor)

            ' Clear
            e.Graphics.Clear(oFillColor)

            ' Draw Image
            Dim rcImage As System.Drawing.Rectangle = New System.Drawing.Rectangle
            If Image IsNot Nothing Then
              ' Example: a 32x24 image, Height 20, Padding top and bottom 2: rcImage.Y = -2, the
              ' side is min(32, 24, 16) = 16, and the square is drawn at X Padding.Left+8, Y 2,
              ' centred in the image box.
              rcImage = New System.Drawing.Rectangle(Padding.Left, (Height - Image.Height) / 2, Image.Width, Image.Height)
              Dim iImageDimension As Int32 = Math.Min(Math.Min(rcImage.Width, rcImage.Height), Height - (Padding.Top + Padding.Bottom))
              Dim rcImage2 As New System.Drawing.Rectangle(rcImage.X + (rcImage.Width - iImageDimension) / 2, rcImage.Y + (rcImage.Height - iImageDimension) / 2, iImageDimension, iImageDimension)
              ' rcImage.Right is Padding.Left plus Image.Width, so iOffset becomes Image.Width
              ' plus the middle padding; the text then starts at Padding.Left plus this, the same
              ' sum GetMyPreferedSize uses.
              iOffset = rcImage.Right + GetMiddlePadding() - Padding.Left
              e.Graphics.DrawImage(Image, rcImage2)
            End If

            ' Draw Text
            Dim rcText As RectangleF = New RectangleF
            If String.IsNullOrWhiteSpace(Text) = False Then
              Dim oSF As SizeF = e.Graphics.MeasureString(Text, Font)
              ' The box is as wide as the measured string and as tall as the area inside top and
              ' bottom padding, so centred alignment puts the text midway vertically.
              rcText = New RectangleF(Padding.Left + iOffset, Padding.Top, oSF.Width, Height - (Padding.Top + Padding.Bottom))
              Using oFormat As System.Drawing.StringFormat = New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.FitBlackBox Or System.Drawing.StringFormatFlags.NoWrap Or System.Drawing.StringFormatFlags.LineLimit Or System.Drawing.StringFormatFlags.NoClip)
                oFormat.Alignment = System.Drawing.StringAlignment.Center
                oFormat.LineAlignment = System.Drawing.StringAlignment.Center
                oFormat.Trimming = StringTrimming.None
                ' This replaces the flags given to the constructor, so LineLimit is not in effect;
                ' the text stays on one line and is not clipped.
                oFormat.FormatFlags = System.Drawing.StringFormatFlags.FitBlackBox Or System.Drawing.StringFormatFlags.NoWrap Or System.Drawing.StringFormatFlags.NoClip
                e.Graphics.DrawString(Text, Font, oForeBrush, rcText, oFormat)
              End Using
            End If

            ' Draw my new border
            If mblnShowBorder Then e.Graphics.DrawRectangle(oPen, New Rectangle(DisplayRectangle.X, DisplayRectangle.Y, DisplayRectangle.Width - 1, DisplayRectangle.Height - 1))
          End Using
        End Using
      End Using

    Catch oEx As Exception
      ' Any exception while painting is traced at error level instead of being raised from the
      ' paint handler.
      TraceException(TraceLevel.Error, oEx)
    End Try

  End Sub

  ''' <summary>
  ''' Width is Padding.Left + image width + middle padding + text width + Padding.Right; height is
  ''' the larger of the text height and the current Height; both are at least 5. The local iHeight
  ''' holds the width and iWidth the height. Example: Padding 2 all round, a 16-wide image, text
  ''' 40x13 and Height 20 give 62x20. Because the current Height is included, height never shrinks
  ''' here.
  ''' </summary>
  Private Function GetMyPreferedSize(ByVal poGrapics As System.Drawing.Graphics) As System.Drawing.Size
    Dim oTextSize = New System.Drawing.SizeF
    Dim oImageSize = New System.Drawing.SizeF

    ' Whitespace-only text measures as zero, matching OnPaint, which skips drawing such text.
    If Trim(Text) <> "" AndAlso poGrapics IsNot Nothing Then
      oTextSize = poGrapics.MeasureString(Text, Font)
    End If

    If (Image IsNot Nothing) Then
      oImageSize = Image.Size
    End If

    Dim iWidth As Int32 = Math.Max(5, Math.Max(oTextSize.Height, Height))

    Dim iHeight As Int32 = Math.Max(5, Padding.Left + oImageSize.Width + GetMiddlePadding() + oTextSize.Width + Padding.Right)

    ' Return
    Return New Size(iHeight, iWidth)
  End Function

  Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
    MyBase.OnSizeChanged(e)

    ' Setting Size raises SizeChanged again, but on that pass the computed size equals the current
    ' one, so the size settles after one extra call. Any outside width change is replaced by the
    ' content width.
    Using oG As System.Drawing.Graphics = CreateGraphics
      ' Adjust self size
      Size = GetMyPreferedSize(oG)
      Invalidate()
    End Using
  End Sub


#End Region
End Class
