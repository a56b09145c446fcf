' Provides three custom tool strip items: an image-and-text label that paints itself and can size
' itself to its content, a host wrapping a four-decimal numeric spinner, and a zero-width spacer
' whose height follows its font. The label and spacer both measure text with a Graphics taken from
' the parent tool strip, so each only measures once a parent exists. Drawing and measuring
' failures are caught and passed to TraceException instead of being thrown.
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows.Forms

Imports System.Windows.Forms.Design
Imports System.ComponentModel.Design

Public Class ToolStripImageLabel

  Inherits System.Windows.Forms.ToolStripItem

  Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)

    MyBase.OnPaint(e)

    Try

      ' Clear the area to draw in
      e.Graphics.Clear(BackColor)

      If (Not Image Is Nothing) Then

        ' Centres the image vertically; for example a 22-pixel item with a 16-pixel image gives y
        ' = 3.
        Dim y As Integer = (Me.Height - Me.Image.Height) / 2

        ' Draw the image
        e.Graphics.DrawImage(Image, New System.Drawing.Point(Me.Padding.Left, y))

      End If

      ' Text is drawn only when something other than spaces remains, so a blank label shows just
      ' the image and border.
      If (Trim(Text) <> "") Then

        Using sf As New StringFormat()

          Using brush As New SolidBrush(Me.ForeColor)

            ' Set or clear the string formatting flags
            With sf

              .Alignment = StringAlignment.Near
              .LineAlignment = StringAlignment.Center
              .FormatFlags = StringFormatFlags.NoWrap

            End With

            ' Measured against a 200-pixel layout width, the same width GetSize uses, so the
            ' painted text fits the computed size.
            Dim sizeF As SizeF = e.Graphics.MeasureString(Me.Text, Me.Font, 200, sf)
            Dim textArea As New RectangleF()
            Dim y As Integer = (Me.Height - sizeF.Height) / 2

            If (Me.Image Is Nothing) Then
              textArea = New RectangleF(New System.Drawing.Point(Me.Padding.Left, y), sizeF)
            Else
              ' With an image, text starts 4 pixels past its right edge, e.g. Padding.Left 2 and a
              ' 16-pixel image put text at x = 22, and the box is at least as tall as the image.
              textArea = New RectangleF(New System.Drawing.Point(Me.Padding.Left + 4 + Me.Image.Width, y), New SizeF(sizeF.Width, Math.Max(sizeF.Height, Me.Image.Height)))
            End If

            e.Graphics.DrawString(Me.Text, Me.Font, brush, textArea, sf)

          End Using

        End Using

      End If

      ' Draw border
      Using pen As Pen = New Pen(Color.FromArgb(128, 128, 128))
        e.Graphics.DrawRectangle(pen, New System.Drawing.Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
      End Using

    Catch ex As Exception

      TraceException(TraceLevel.Error, ex, "", "")

    End Try

  End Sub

  ''' <summary>
  ''' Computes the content size from padding, image and measured text; without AutoSize or a parent
  ''' it returns an empty Size, and a measuring failure falls back to 20 by 20.
  ''' </summary>
  Private Function GetSize() As Size

    Dim oSize As Size = New Drawing.Size(20, 20)

    If (Me.AutoSize AndAlso Not Me.Parent Is Nothing) Then

      Try


        Dim nWidth As Integer = 0
        Dim nHeight As Integer = 0

        If (Trim(Me.Text) <> "") Then

          Dim sizeF As SizeF
          Using graphics As Graphics = Me.Parent.CreateGraphics()

            Using sf As New StringFormat()

              ' Set or clear the string formatting flags
              With sf

                .Alignment = StringAlignment.Center
                .LineAlignment = StringAlignment.Near
                .FormatFlags = StringFormatFlags.NoWrap

              End With

              sizeF = graphics.MeasureString(Me.Text, Me.Font, 200, sf)

            End Using

          End Using

          If (Not Me.Image Is Nothing) Then
            ' Example: padding 2 on each side, a 16x16 image and text measuring 40.3 by 13.2 give
            ' width 2+16+4+41+2 = 65 and height 2+max(16,14)+2 = 20.
            nWidth = Me.Padding.Left + Me.Image.Width + 4 + CInt(sizeF.Width + 1.0F) + Me.Padding.Right
            nHeight = Me.Padding.Top + Math.Max(Me.Image.Height, CInt(sizeF.Height + 1.0F)) + Me.Padding.Bottom
          Else
            nWidth = Me.Padding.Left + CInt(sizeF.Width + 1.0F) + Me.Padding.Right
            nHeight = Me.Padding.Top + CInt(sizeF.Height + 1.0F) + Me.Padding.Bottom
          End If

        Else

          If (Not Me.Image Is Nothing) Then
            nWidth = Me.Padding.Left + Me.Image.Width + Me.Padding.Right
            nHeight = Me.Padding.Top + Me.Image.Height + Me.Padding.Bottom
          Else
            nWidth = 20
            nHeight = 20
          End If

        End If

        oSize = New Drawing.Size(nWidth, nHeight)

      Catch ex As Exception

        TraceException(TraceLevel.Error, ex, "", "")

      End Try

      Return oSize

    Else

      Return Nothing

    End If

  End Function

  ''' <summary>
  ''' Keeps the current X and Y and applies the computed size only when the bounds actually change,
  ''' avoiding needless layout passes.
  ''' </summary>
  Public Sub SetSize()

    If (Me.AutoSize AndAlso Not Me.Parent Is Nothing) Then

      Try

        Dim oSize As Size = Me.GetSize()
        Dim oRectangle As Rectangle = New Rectangle(Me.Bounds.X, Me.Bounds.Y, oSize.Width, oSize.Height)

        If (Not Me.Bounds.Equals(oRectangle)) Then Me.SetBounds(oRectangle)

      Catch ex As Exception

        TraceException(TraceLevel.Error, ex, "", "")

      End Try

    End If

  End Sub

  ''' <summary>
  ''' When AutoSize is on, layout uses the content size from GetSize; before the item has a parent
  ''' this is an empty Size.
  ''' </summary>
  Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size

    If (Me.AutoSize) Then

      Return GetSize()

    Else

      Return MyBase.GetPreferredSize(constrainingSize)

    End If

  End Function

End Class

<System.ComponentModel.DesignerCategory("code")>
<ToolStripItemDesignerAvailability(ToolStripItemDesignerAvailability.All)>
Public Class ToolStripNumUpDown

  Inherits ToolStripControlHost

  Private moNumericUpDown As NumericUpDown

  Public Sub New()

    ' Call the ToolStripControlHost Constructor 
    MyBase.New(createcomponent())

  End Sub

  Public ReadOnly Property NumericUpDown() As NumericUpDown
    Get
      Return DirectCast(Me.Control, NumericUpDown)
    End Get
  End Property

  ''' <summary>
  ''' Shared because it must build the control before the base constructor runs. The spinner covers
  ''' 0.0001 to 9.9999 in steps of 0.0001.
  ''' </summary>
  Private Shared Function createcomponent() As Control

    ' Create a new instance of the control 
    Dim c As NumericUpDown = New NumericUpDown()

    c.Maximum = 9.9999
    c.Minimum = 0.0001
    c.Increment = 0.0001
    c.DecimalPlaces = 4

    c.BorderStyle = BorderStyle.FixedSingle

    Return c

  End Function

End Class

Public Class ToolStripSizer

  Inherits System.Windows.Forms.ToolStripItem

  ''' <summary>
  ''' Width stays 0; only the height is derived from the font.
  ''' </summary>
  Private moPreferedSize As Size = New Size(0, 20)
  Private moLastFont As Font

  Protected Overrides ReadOnly Property DefaultSize() As Size
    Get
      Return moPreferedSize
    End Get
  End Property

  Public Overrides Property Size() As Size
    Get
      Return moPreferedSize
    End Get
    Set(value As Size)
      ' The value passed in is ignored, so the base size is always the preferred size computed
      ' from the font.
      MyBase.Size = moPreferedSize
    End Set
  End Property

  Public Overrides Property Font As Font
    Get
      Return MyBase.Font
    End Get
    Set(value As Font)
      MyBase.Font = value
      UpdatePreferedSize()
    End Set
  End Property

  Public Overrides Function GetPreferredSize(constrainingSize As Size) As Size
    Return moPreferedSize
  End Function

  Private Sub UpdatePreferedSize()

    Try

      ' Measures again only when a parent exists and the font differs from the last one measured;
      ' the stored clone is what the next change is compared with.
      If (Not Parent Is Nothing AndAlso (moLastFont Is Nothing OrElse Not moLastFont.Equals(Font))) Then

        moLastFont = DirectCast(Font.Clone(), Font)
        Dim oSizeF As SizeF = New SizeF(0, 0)
        Using g As Graphics = Parent.CreateGraphics

          Using sf As StringFormat = New StringFormat()

            sf.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip
            sf.Trimming = StringTrimming.None
            sf.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None

            oSizeF = g.MeasureString("B", Font, New SizeF(10000, 10000), sf)

            ' Height is 1.1 times the height of a measured "B", e.g. 13.6 becomes 15.
            Dim oSize As Size = New Size(0, oSizeF.Height * 1.1)

            If (Not oSize.Equals(moPreferedSize)) Then

              moPreferedSize = oSize
              ' Goes through the overridden Size setter, which pushes the new preferred size into
              ' the base item.
              Size = moPreferedSize

            End If

          End Using

        End Using

      End If

    Catch ex As Exception

      TraceException(TraceLevel.Error, ex, "", "")

    End Try

  End Sub

End Class
