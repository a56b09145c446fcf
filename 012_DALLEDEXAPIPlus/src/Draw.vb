''' <summary>
''' Shared drawing helpers for themed toolstrip items and buttons: they size items and text, fit
''' images into bounds, paint small vector symbols and check marks, and derive colors. The central
''' painter, DrawButtonImageAndText, picks colors from the button, the Theme singleton or a dynamic
''' back color. It then calls GetContrastForeColor, DrawSpecialButton (which calls
''' DrawSpecialSymbol) or GetImageRect (which calls GetProportionalRect) to lay out and draw. The
''' color helpers shift RGB channels by fixed amounts and compare luminance computed with
''' 0.299/0.587/0.114 weights. Many members catch exceptions, report them through ErrorTrace and
''' return a fallback, so a failure shows as a default size, an empty rectangle or an unchanged
''' color instead of propagating.
''' </summary>
Public Class Draw
    ''' <summary>
    ''' Gap in pixels between an image and its text, used both when sizing an item in
    ''' GetItemPreferredSize and when narrowing the text rectangle in DrawButtonImageAndText.
    ''' </summary>
    Public Const IMAGETEXTPADDING As Integer = 3

    ''' <summary>
    ''' Compares two colors through their ColorTranslator HTML text, which carries no alpha, so
    ''' colors that differ only in transparency compare equal.
    ''' </summary>
    Public Shared Function ColorEqual(ByVal a As Color, ByVal b As Color) As Boolean
        Return (ColorTranslator.ToHtml(a).Equals(ColorTranslator.ToHtml(b)))
    End Function

    ''' <summary>
    ''' Estimates an item's width as text plus square image plus gap, and its height as the larger
    ''' of the two. The text's width counts with the 2 px border on each side of it. A null item
    ''' returns 20x20, and so does an exception. Example: text 40x15 and item height 22 give
    ''' 44+22+3=69 by 22.
    ''' </summary>
    Public Shared Function GetItemPreferredSize(ByVal item As ToolStripItem) As Size
        Dim loSize As Size = New Size(20, 20)
        Try
            If item IsNot Nothing Then
                Dim lnPadding As Integer = 0
                Dim lbDrawImage As Boolean = (item.DisplayStyle = ToolStripItemDisplayStyle.Image OrElse item.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText)
                ' Text is measured for the Text style even when Text is empty, but for
                ' ImageAndText only when Text is non-empty. The None style sets neither flag and
                ' yields a 0x0 size, not the 20x20 fallback.
                Dim lbDrawText As Boolean = (Not String.IsNullOrEmpty(item.Text) AndAlso item.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText) OrElse item.DisplayStyle = ToolStripItemDisplayStyle.Text
                Dim loTextSize As SizeF = SizeF.Empty
                Dim loImageSize As Size = Size.Empty
                ' Measuring needs a Graphics from the owning control, so an item with no current
                ' parent gets zero text width and height even when lbDrawText is true.
                Dim loParent As Control = item.GetCurrentParent()

                If lbDrawText AndAlso loParent IsNot Nothing Then
                    ' CreateGraphics gives a Graphics bound to the parent control, and the Using
                    ' block disposes it as soon as the measurement is done.
                    Using lo As Graphics = loParent.CreateGraphics()
                        Using loSF As StringFormat = New StringFormat()
                            ' Single-line measurement with no clipping and no hotkey-prefix
                            ' processing, so an ampersand is measured as a literal character.
                            ' These are the same flags DrawButtonImageAndText uses when wrapping
                            ' is off. The 10000 x 10000 layout box is large enough that no line is
                            ' cut short.
                            loSF.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip
                            loSF.Trimming = StringTrimming.None
                            loSF.HotkeyPrefix = Drawing.Text.HotkeyPrefix.None
                            loTextSize = lo.MeasureString(item.Text, item.Font, New SizeF(10000, 10000), loSF)
                            ' The item paints its text inside its ContentRectangle, its bounds less 2 px each side.
                            loTextSize.Width += 4
                        End Using
                    End Using
                End If

                If lbDrawImage Then
                    loImageSize = New Size(item.Size.Height, item.Size.Height)
                End If
                If lbDrawText AndAlso lbDrawImage Then
                    lnPadding = IMAGETEXTPADDING
                End If

                ' CInt rounds the summed float width to the nearest integer, sending halves to the
                ' even value. The height is the rounded text height or the image side, whichever
                ' is larger.
                Return New Size(CInt(loTextSize.Width + loImageSize.Width + lnPadding), Math.Max(CInt(loTextSize.Height), loImageSize.Height))
            End If
        Catch ex As Exception
            ErrorTrace("Draw::GetItemPreferredSize, Error: {0}", ex)
        End Try
        Return loSize
    End Function
    ''' <summary>
    ''' Measures value as one unwrapped line in the caller's Graphics and font and returns that size
    ''' rounded to whole pixels. The image size and padding stay zero here, so the result is the
    ''' text size alone. A null Graphics or font, or an exception, returns 20x20. Example: a
    ''' measured 52.4 x 15.6 gives 52 x 16.
    ''' </summary>
    Public Shared Function GetTextContainerPreferredSize(ByVal g As Graphics, ByVal font As Font, ByVal value As String) As Size
        Dim loSize As Size = New Size(20, 20)
        Try
            If g IsNot Nothing AndAlso font IsNot Nothing Then
                Dim lnPadding As Integer = 0
                Dim loTextSize As SizeF = SizeF.Empty
                Dim loImageSize As Size = Size.Empty

                Using loSF As StringFormat = New StringFormat()
                    loSF.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip
                    loSF.Trimming = StringTrimming.None
                    loSF.HotkeyPrefix = Drawing.Text.HotkeyPrefix.None
                    loTextSize = g.MeasureString(value, font, New SizeF(10000, 10000), loSF)
                End Using

                Return New Size(CInt(loTextSize.Width + loImageSize.Width + lnPadding), Math.Max(CInt(loTextSize.Height), loImageSize.Height))
            End If
        Catch ex As Exception
            ErrorTrace("Draw::GetTextContainerPreferredSize, Error: {0}", ex)
        End Try
        Return loSize
    End Function
    ''' <summary>
    ''' Sizes a rectangle with fit's aspect ratio so it lies inside bounds. It then places it either
    ''' 2 px from the left edge and vertically centered (imageleft) or centered both ways. The side
    ''' whose fit-to-bounds ratio is larger is clamped to the bounds less padding, or to fit's own
    ''' size if smaller. The other side is derived from fit's aspect ratio, so the result is never
    ''' larger than fit. Empty input gives Rectangle.Empty.
    ''' </summary>
    Public Shared Function GetProportionalRect(ByVal bounds As Rectangle, ByVal fit As Size, ByVal imageleft As Boolean, Optional ByVal scalemode As ImageScaleMode = ImageScaleMode.None, Optional ByVal padding As Integer = 0) As Rectangle
        Dim lo As Rectangle = Rectangle.Empty
        Try
            Dim loSource As Rectangle = bounds
            ' Rectangle.IsEmpty is true only when location and size are all zero, and Size.IsEmpty
            ' only when both sides are zero. A bounds with a nonzero origin therefore passes this
            ' check whatever its size.
            If loSource.IsEmpty OrElse fit.IsEmpty Then
                Return Rectangle.Empty
            End If

            ' A ratio above 1 means fit is larger than bounds in that dimension. Example: fit
            ' 64x32 in bounds 40x40 gives 1.6 and 0.8, so width is the constraining side.
            Dim lnScaleWidth As Double = CDbl(fit.Width) / CDbl(loSource.Width)
            Dim lnScaleHeight As Double = CDbl(fit.Height) / CDbl(loSource.Height)

            'when padding, pad by needed amount to fit, not by too much!!
            If scalemode = ImageScaleMode.PadToFit Then
                ' With PadToFit, ratios under 1 are raised to 1. When both were under 1 they tie,
                ' and the height branch below is taken.
                lnScaleWidth = Math.Max(lnScaleWidth, 1)
                lnScaleHeight = Math.Max(lnScaleHeight, 1)
            End If

            '' Determine Scale
            If lnScaleWidth > lnScaleHeight Then
                ' Example (fit 64x32, bounds 40x40, padding 2): width = Min(38, 64) = 38 and
                ' height = Int(32 / 64 * 38) = 19. The height is truncated, not rounded.
                Dim width As Integer = Math.Min(loSource.Width - padding, fit.Width)
                Dim height As Integer = CInt(Int((CDbl(fit.Height) / CDbl(fit.Width)) * width))
                lo = New Rectangle(0, 0, width, height)
            Else
                ' Example (fit 16x16, bounds 100x20, padding 2): ratios 0.16 and 0.8 lead here, so
                ' height = Min(18, 16) = 16 and width = 16.
                Dim height As Integer = Math.Min(loSource.Height - padding, fit.Height)
                Dim width As Integer = CInt(Int((CDbl(fit.Width) / CDbl(fit.Height)) * height))
                lo = New Rectangle(0, 0, width, height)
            End If

            If imageleft Then
                ' Image-left placement uses a fixed 2 px inset and floors the vertical offset with
                ' Int. Bounds 100x20 at the origin with a 16x16 result give (2, 2).
                lo = New Rectangle(loSource.X + 2, loSource.Y + CInt(Int((loSource.Height - lo.Height) / 2)), lo.Width, lo.Height)
            Else
                ' Centered placement rounds with CInt, which sends halves to the even integer. The
                ' 38x19 result in 40x40 bounds gets offsets 1 and CInt(10.5) = 10.
                lo = New Rectangle(loSource.X + CInt((loSource.Width - lo.Width) / 2), loSource.Y + CInt((loSource.Height - lo.Height) / 2), lo.Width, lo.Height)
            End If
        Catch ex As Exception
            ' On an exception the rectangle computed so far is returned, which may still be Empty.
            ErrorTrace("Draw::GetProportionalRect Error: {0}", ex)
        End Try

        Return lo
    End Function
    ''' <summary>
    ''' Fills rect with backcolor and draws the symbol over it, but only for values declared in
    ''' SpecialButtonType. An undefined value paints nothing, not even the background. bordercolor
    ''' is handed on to DrawSpecialSymbol unchanged.
    ''' </summary>
    Public Shared Sub DrawSpecialButton(ByVal graphics As Graphics, ByVal button As SpecialButtonType, ByVal forecolor As Color, ByVal backcolor As Color, ByVal bordercolor As Color, ByVal rect As Rectangle)
        Using loBrush As SolidBrush = New SolidBrush(backcolor)
            If [Enum].IsDefined(GetType(SpecialButtonType), button) Then
                graphics.FillRectangle(loBrush, rect)
                DrawSpecialSymbol(graphics, button, forecolor, bordercolor, rect)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Draws one symbol in forecolor, sized from rect and centered in it; a value without a Case
    ''' draws nothing. The brush and all pens are created up front and disposed together at the end,
    ''' whichever Case runs. The circle and triangle Cases save the Graphics state, switch to
    ''' high-quality smoothing and restore the state in Finally, so the caller's smoothing mode is
    ''' unchanged afterwards. The other Cases draw with the caller's settings.
    ''' </summary>
    Public Shared Sub DrawSpecialSymbol(ByVal graphics As Graphics, ByVal button As SpecialButtonType, ByVal forecolor As Color, ByVal bordercolor As Color, ByVal rect As Rectangle)
        Using loBrush As SolidBrush = New SolidBrush(forecolor)
            Using loPen As Pen = New Pen(forecolor, 1)
                Using loPen3 As Pen = New Pen(forecolor, 3)
                    Using loPen2 As Pen = New Pen(forecolor, 2)
                        Dim lnShapeDim, lnTopPointY, lnBasePointY, lnLeftPointX, lnHalfBaseX, lnHalfHeight As Single
                        Select Case button
                            Case SpecialButtonType.UP_TRIANGLE
                                ' Triangle geometry shared by several Cases. A square of side
                                ' lnShapeDim (rect less 4 px wide or 2 px high, whichever is
                                ' smaller) is centered in rect. The triangle spans the square's
                                ' full width and the middle half of its height. Example: rect
                                ' 16x16 at the origin gives dim 12 and square corner (2, 2). The
                                ' points are (2, 11), (8, 5) and (14, 11), an apex-up triangle 12
                                ' wide and 6 high.
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(0) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY)
                                lavPoints(2) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY + lnHalfHeight)
                                graphics.FillPolygon(loBrush, lavPoints)
                            Case SpecialButtonType.DOWN_TRIANGLE
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                ' Same square as the up triangle, mirrored vertically: with rect
                                ' 16x16 the points are (14, 5), (8, 11) and (2, 5), apex down. The
                                ' reversed index order does not change the filled area.
                                lavPoints(2) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(0) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY)
                                graphics.FillPolygon(loBrush, lavPoints)
                            ' Same points as UP_TRIANGLE, but outlined with the 1 px pen instead
                            ' of filled.
                            Case SpecialButtonType.THIN_UP_TRIANGLE
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(0) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY)
                                lavPoints(2) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY + lnHalfHeight)
                                graphics.DrawPolygon(loPen, lavPoints)
                            ' Outlined counterpart of DOWN_TRIANGLE, drawn with the 1 px pen.
                            Case SpecialButtonType.THIN_DOWN_TRIANGLE
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(2) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(0) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY)
                                graphics.DrawPolygon(loPen, lavPoints)
                            Case SpecialButtonType.CLOSE
                                ' Three stacked 1 px horizontal lines at the bottom of a 7x7 box
                                ' centered in rect form a 3 px bar. Example: rect 16x16 gives
                                ' offsets Int(9 / 2) = 4 and box (4, 4, 7, 7). Lines are drawn at
                                ' y = 11, 10 and 9, from x = 4 to 11.
                                Dim lnDim As Integer = 7
                                Dim lnx As Integer = CInt(Int((rect.Width - lnDim) / 2))
                                Dim lny As Integer = CInt(Int((rect.Height - lnDim) / 2))
                                Dim loRect As Rectangle = New Rectangle(rect.X + lnx, rect.Y + lny, lnDim, lnDim)

                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Bottom)
                                loRect.Offset(0, -1)
                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Bottom)
                                loRect.Offset(0, -1)
                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Bottom)
                            Case SpecialButtonType.CHECK_UP                      '' Check up
                                ' Outline of a 7x7 box centered as for CLOSE, with the top edge
                                ' drawn twice (at Y and Y+1) so it is 2 px thick.
                                Dim lnDim As Integer = 7
                                Dim lnx As Integer = CInt(Int((rect.Width - lnDim) / 2))
                                Dim lny As Integer = CInt(Int((rect.Height - lnDim) / 2))
                                Dim loRect As Rectangle = New Rectangle(rect.X + lnx, rect.Y + lny, lnDim, lnDim)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.X, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.Right, loRect.Y)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y + 1, loRect.Right, loRect.Y + 1)
                                graphics.DrawLine(loPen, loRect.Right, loRect.Y, loRect.Right, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Bottom)

                            Case SpecialButtonType.CHECK_OVERLAY                      '' Check overlay
                                ' Two overlapping 5x5 outlines with doubled top edges. The first
                                ' is shifted 1 right and 1 up from center. Its left side stops 4
                                ' px above the bottom and its bottom edge starts 4 px in, leaving
                                ' a gap where the second box sits. The second is moved 3 left and
                                ' 3 down from the first and drawn whole.
                                Dim lnDim As Integer = 5
                                Dim lnx As Integer = CInt(Int((rect.Width - lnDim) / 2))
                                Dim lny As Integer = CInt(Int((rect.Height - lnDim) / 2))
                                Dim loRect As Rectangle = New Rectangle(rect.X + lnx, rect.Y + lny, lnDim, lnDim)
                                loRect.Offset(1, -1)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.X, loRect.Bottom - 4)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.Right, loRect.Y)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y + 1, loRect.Right, loRect.Y + 1)
                                graphics.DrawLine(loPen, loRect.Right, loRect.Y, loRect.Right, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X + 4, loRect.Bottom, loRect.Right, loRect.Bottom)

                                loRect.Offset(-3, 3)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.X, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.Right, loRect.Y)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y + 1, loRect.Right, loRect.Y + 1)
                                graphics.DrawLine(loPen, loRect.Right, loRect.Y, loRect.Right, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Bottom)
                            Case SpecialButtonType.CLEAR_FILTER
                                ' Both diagonals of a centered 7x7 box are drawn, then redrawn 1
                                ' px to the left, so each stroke is 2 px wide.
                                Dim lnDim As Integer = 7
                                Dim lnx As Integer = CInt(Int((rect.Width - lnDim) / 2))
                                Dim lny As Integer = CInt(Int((rect.Height - lnDim) / 2))
                                Dim loRect As Rectangle = New Rectangle(rect.X + lnx, rect.Y + lny, lnDim, lnDim)

                                ' Draw "X"
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.Right, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Y)
                                loRect.Offset(-1, 0)
                                graphics.DrawLine(loPen, loRect.X, loRect.Y, loRect.Right, loRect.Bottom)
                                graphics.DrawLine(loPen, loRect.X, loRect.Bottom, loRect.Right, loRect.Y)

                            Case SpecialButtonType.DOWN_CARAT
                                ' Builds the same apex-up triangle as UP_TRIANGLE and rotates it
                                ' 90 degrees about rect's center. GDI+ turns positive angles
                                ' clockwise in its y-down space, so the filled apex ends up
                                ' pointing right.
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(0) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY)
                                lavPoints(2) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY + lnHalfHeight)
                                '' Now rotate
                                Using transform As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
                                    Using matrix As Drawing2D.Matrix = New Drawing2D.Matrix()
                                        transform.AddPolygon(lavPoints)
                                        Dim loPointF As PointF = New PointF(CSng(rect.X + (rect.Width / 2)), CSng(rect.Y + (rect.Height / 2)))
                                        matrix.RotateAt(90, loPointF)
                                        transform.Transform(matrix)
                                        graphics.FillPath(loBrush, transform)
                                    End Using
                                End Using
                            Case SpecialButtonType.UP_CARAT
                                ' Same as DOWN_CARAT but rotated by -90 degrees, so the filled
                                ' apex points left.
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(0) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY)
                                lavPoints(2) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY + lnHalfHeight)
                                '' Now rotate
                                Using transform As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
                                    Using matrix As Drawing2D.Matrix = New Drawing2D.Matrix()
                                        transform.AddPolygon(lavPoints)
                                        Dim loPointF As PointF = New PointF(CSng(rect.X + (rect.Width / 2)), CSng(rect.Y + (rect.Height / 2)))
                                        matrix.RotateAt(-90, loPointF)
                                        transform.Transform(matrix)
                                        graphics.FillPath(loBrush, transform)
                                    End Using
                                End Using
                            Case SpecialButtonType.RIGHT_TRIANGLE
                                ' Rotated by +90 degrees like DOWN_CARAT, so the apex points
                                ' right, but stroked with the 1 px pen instead of filled.
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(0) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY)
                                lavPoints(2) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY + lnHalfHeight)
                                '' Now rotate
                                Using transform As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
                                    Using matrix As Drawing2D.Matrix = New Drawing2D.Matrix()
                                        transform.AddPolygon(lavPoints)
                                        Dim loPointF As PointF = New PointF(CSng(rect.X + (rect.Width / 2)), CSng(rect.Y + (rect.Height / 2)))
                                        matrix.RotateAt(90, loPointF)
                                        transform.Transform(matrix)
                                        graphics.DrawPath(loPen, transform)
                                    End Using
                                End Using
                            Case SpecialButtonType.LEFT_CARAT
                                ' Rotated by -90 degrees like UP_CARAT, so the apex points left,
                                ' and stroked with the 1 px pen.
                                lnShapeDim = Math.Min(rect.Width - 4, rect.Height - 2)
                                lnLeftPointX = (CSng(rect.Width - lnShapeDim) / 2) + rect.X
                                lnTopPointY = (CSng(rect.Height - lnShapeDim) / 2) + rect.Y
                                lnBasePointY = CSng(((lnShapeDim - (0.5 * lnShapeDim)) / 2))
                                lnHalfBaseX = CSng(lnShapeDim / 2)
                                lnHalfHeight = CSng(lnShapeDim / 2)
                                Dim lavPoints(2) As PointF
                                lavPoints(0) = New PointF(lnLeftPointX, lnTopPointY + lnBasePointY + lnHalfHeight)
                                lavPoints(1) = New PointF(lnLeftPointX + lnHalfBaseX, lnTopPointY + lnBasePointY)
                                lavPoints(2) = New PointF(lnLeftPointX + lnShapeDim, lnTopPointY + lnBasePointY + lnHalfHeight)
                                '' Now rotate
                                Using transform As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
                                    Using matrix As Drawing2D.Matrix = New Drawing2D.Matrix()
                                        transform.AddPolygon(lavPoints)
                                        Dim loPointF As PointF = New PointF(CSng(rect.X + (rect.Width / 2)), CSng(rect.Y + (rect.Height / 2)))
                                        matrix.RotateAt(-90, loPointF)
                                        transform.Transform(matrix)
                                        graphics.DrawPath(loPen, transform)
                                    End Using
                                End Using
                            Case SpecialButtonType.BOX
                                ' Filled square 3 px smaller than rect's shorter side, centered,
                                ' with CInt rounding the half-pixel offset an odd difference
                                ' leaves. Example: rect 16x20 gives side 13 and corner (CInt(1.5),
                                ' CInt(3.5)) = (2, 4).
                                Dim lnDim As Integer = Math.Min(rect.Width, rect.Height) - 3
                                Dim lnx As Single = CSng(rect.Width - lnDim) / 2 + rect.X
                                Dim lny As Single = CSng(rect.Height - lnDim) / 2 + rect.Y
                                Dim loRect As Rectangle = New Rectangle(CInt(lnx), CInt(lny), lnDim, lnDim)
                                graphics.FillRectangle(loBrush, loRect)
                            Case SpecialButtonType.BOX_OUTLINE
                                ' Side is 5 px smaller, not 3, because the 2 px pen is centered on
                                ' the rectangle's edge and extends beyond loRect.
                                Dim lnDim As Integer = Math.Min(rect.Width, rect.Height) - 5
                                Dim lnx As Single = CSng(rect.Width - lnDim) / 2 + rect.X
                                Dim lny As Single = CSng(rect.Height - lnDim) / 2 + rect.Y
                                Dim loRect As Rectangle = New Rectangle(CInt(lnx), CInt(lny), lnDim, lnDim)
                                graphics.DrawRectangle(loPen2, loRect)
                            Case SpecialButtonType.CIRCLE_FILL
                                ' Filled circle with the same geometry as BOX. On an error the
                                ' trace is written and the saved state is still restored.
                                Dim loS As Drawing2D.GraphicsState = graphics.Save()
                                Try
                                    graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                    Using loBorderPen As Pen = New Pen(bordercolor, 1)
                                        Dim lnDim As Integer = Math.Min(rect.Width, rect.Height) - 3
                                        Dim lnx As Single = CSng(rect.Width - lnDim) / 2 + rect.X
                                        Dim lny As Single = CSng(rect.Height - lnDim) / 2 + rect.Y
                                        Dim loRect As Rectangle = New Rectangle(CInt(lnx), CInt(lny), lnDim, lnDim)
                                        graphics.FillEllipse(loBrush, loRect)
                                    End Using
                                Catch ex As Exception
                                    ErrorTrace("Draw::DrawSpecialSymbol Error: {0}", ex)
                                Finally
                                    graphics.Restore(loS)
                                End Try
                            Case SpecialButtonType.CIRCLE_OUTLINE
                                Dim loS As Drawing2D.GraphicsState = graphics.Save()
                                Try
                                    graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                    ' Circle stroked with the 2 px pen on a square 5 px smaller
                                    ' than the shorter side, sized as for BOX_OUTLINE.
                                    Dim lnDim As Integer = Math.Min(rect.Width, rect.Height) - 5
                                    Dim lnx As Single = CSng(rect.Width - lnDim) / 2 + rect.X
                                    Dim lny As Single = CSng(rect.Height - lnDim) / 2 + rect.Y
                                    Dim loRect As Rectangle = New Rectangle(CInt(lnx), CInt(lny), lnDim, lnDim)
                                    graphics.DrawEllipse(loPen2, loRect)
                                Catch ex As Exception
                                    ErrorTrace("Draw::DrawSpecialSymbol Error: {0}", ex)
                                Finally
                                    graphics.Restore(loS)
                                End Try
                            Case SpecialButtonType.TRIANGLE_FILL
                                Dim loS As Drawing2D.GraphicsState = graphics.Save()
                                Try
                                    graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                    ' Apex-up triangle centered on rect's middle point, with width
                                    ' and height both 2 * lnDimHalf. Example: rect 16x16 gives
                                    ' lnDim 13, lnDimHalf = CInt(6.5) = 6 and center (8, 8). The
                                    ' points are (8, 2), (2, 14) and (14, 14).
                                    Dim lnDim As Integer = Math.Min(rect.Width, rect.Height) - 3
                                    Dim lnDimHalf As Integer = CInt(lnDim / 2.0)
                                    Dim loCenter As Point = New Point((CInt(rect.Width / 2)) + rect.X, (CInt(rect.Height / 2)) + rect.Y)
                                    Dim lavPoints(2) As PointF
                                    lavPoints(0) = New PointF(loCenter.X, loCenter.Y - lnDimHalf)
                                    lavPoints(1) = New PointF(loCenter.X - lnDimHalf, loCenter.Y + lnDimHalf)
                                    lavPoints(2) = New PointF(loCenter.X + lnDimHalf, loCenter.Y + lnDimHalf)
                                    graphics.FillPolygon(loBrush, lavPoints)
                                Catch ex As Exception
                                    ErrorTrace("Draw::DrawSpecialSymbol Error: {0}", ex)
                                Finally
                                    graphics.Restore(loS)
                                End Try
                            Case SpecialButtonType.TRIANGLE_OUTLINE
                                Dim loS As Drawing2D.GraphicsState = graphics.Save()
                                Try
                                    graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                    ' Same construction as TRIANGLE_FILL with a side 5 px smaller,
                                    ' stroked with the 2 px pen.
                                    Dim lnDim As Integer = Math.Min(rect.Width, rect.Height) - 5
                                    Dim lnDimHalf As Integer = CInt(lnDim / 2.0)
                                    Dim loCenter As Point = New Point((CInt(rect.Width / 2)) + rect.X, (CInt(rect.Height / 2)) + rect.Y)
                                    Dim lavPoints(2) As PointF
                                    lavPoints(0) = New PointF(loCenter.X, loCenter.Y - lnDimHalf)
                                    lavPoints(1) = New PointF(loCenter.X - lnDimHalf, loCenter.Y + lnDimHalf)
                                    lavPoints(2) = New PointF(loCenter.X + lnDimHalf, loCenter.Y + lnDimHalf)
                                    graphics.DrawPolygon(loPen2, lavPoints)
                                Catch ex As Exception
                                    ErrorTrace("Draw::DrawSpecialSymbol Error: {0}", ex)
                                Finally
                                    graphics.Restore(loS)
                                End Try
                        End Select

                    End Using
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Chooses the theme back color from the item state. Selected and pressed gives the down color
    ''' and selected alone the over color. Otherwise checked gives the checked color, else the plain
    ''' flat color. Selection is tested first, so a checked item under the mouse shows the over or
    ''' down color. item must not be Nothing, since nothing here guards it.
    ''' </summary>
    Public Shared Function GetThemeBackcolor(ByVal item As IToolStripItemThemeable) As Color
        Dim loRet As Color = SystemColors.Control
        loRet = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        If item.Selected Then
            If item.Pressed Then
                loRet = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
            Else
                loRet = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
            End If
        Else
            If item.Checked Then
                loRet = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
            Else
                loRet = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            End If
        End If
        Return loRet
    End Function
    ''' <summary>
    ''' Places image within themeable's Bounds, with coordinates relative to the item's top-left
    ''' corner. Unscaled images keep their size: 2 px from the left and vertically centered when the
    ''' image goes left, otherwise centered. Scaled images are fitted by GetProportionalRect into
    ''' the bounds inset 1 px per side, with 2 px padding. Drop-down items leave out 13 px on the
    ''' right in both modes. image and themeable must not be Nothing.
    ''' </summary>
    Public Shared Function GetImageRect(ByVal image As Image, ByVal themeable As IToolStripItemThemeable) As Rectangle
        Dim loSource As Rectangle = New Rectangle()
        Dim lbDropDown As Boolean = IsDropDownItem(themeable)
        Dim lbImageLeft As Boolean = IsItemImageLeft(themeable)
        If themeable.ScaleMode = ImageScaleMode.None Then
            If lbImageLeft Then
                ' Left placement is the same for drop-down and plain items.
                If Not lbDropDown Then
                    loSource = New Rectangle(2, CInt((themeable.Bounds.Height - image.Height) / 2), image.Width, image.Height)
                Else
                    loSource = New Rectangle(2, CInt((themeable.Bounds.Height - image.Height) / 2), image.Width, image.Height)
                End If
            Else
                If Not lbDropDown Then
                    ' Example: bounds 40x24 with a 16x16 image gives (12, 4). For a drop-down, (40
                    ' - 13 - 16) / 2 = 5.5, which CInt rounds to 6.
                    loSource = New Rectangle(CInt((themeable.Bounds.Width - image.Width) / 2), CInt((themeable.Bounds.Height - image.Height) / 2), image.Width, image.Height)
                Else
                    loSource = New Rectangle(CInt((themeable.Bounds.Width - 13 - image.Width) / 2), CInt((themeable.Bounds.Height - image.Height) / 2), image.Width, image.Height)
                End If
            End If
        Else
            loSource = New Rectangle(1, 1, image.Width, image.Height)
            Dim targetRectangle As Rectangle
            If Not lbDropDown Then
                ' The 1 px inset on each side keeps the scaled image off the item's edge.
                targetRectangle = New Rectangle(1, 1, themeable.Bounds.Width - 2, themeable.Bounds.Height - 2)
            Else
                targetRectangle = New Rectangle(1, 1, themeable.Bounds.Width - 13 - 2, themeable.Bounds.Height - 2)
            End If
            loSource = GetProportionalRect(targetRectangle, image.Size, lbImageLeft, themeable.ScaleMode, 2)
        End If
        Return loSource
    End Function
    ''' <summary>
    ''' Button counterpart of the overload above, with three differences. Left placement pins the
    ''' image to the top (Y = 0) instead of centering it. Scaled images use the full bounds with no
    ''' 1 px inset. Left placement is read from themeable.IsImageLeft. DrawButtonImageAndText uses
    ''' the result both to draw the image and to decide where the text starts.
    ''' </summary>
    Public Shared Function GetImageRect(ByVal image As Image, ByVal themeable As IButtonThemeable) As Rectangle
        Dim loSource As Rectangle = New Rectangle()
        Dim lbDropDown As Boolean = IsDropDownItem(themeable)
        Dim lbImageLeft As Boolean = themeable.IsImageLeft
        If themeable.ScaleMode = ImageScaleMode.None Then
            If lbImageLeft Then
                If Not lbDropDown Then
                    loSource = New Rectangle(2, 0, image.Width, image.Height)
                Else
                    loSource = New Rectangle(2, 0, image.Width, image.Height)
                End If
            Else
                If Not lbDropDown Then
                    loSource = New Rectangle(CInt((themeable.Bounds.Width - image.Width) / 2), CInt((themeable.Bounds.Height - image.Height) / 2), image.Width, image.Height)
                Else
                    loSource = New Rectangle(CInt((themeable.Bounds.Width - 13 - image.Width) / 2), CInt((themeable.Bounds.Height - image.Height) / 2), image.Width, image.Height)
                End If
            End If
        Else
            loSource = New Rectangle(0, 0, image.Width, image.Height)

            ' Determine the scale
            Dim targetRectangle As Rectangle
            If Not lbDropDown Then
                targetRectangle = New Rectangle(0, 0, themeable.Bounds.Width, themeable.Bounds.Height)
            Else
                targetRectangle = New Rectangle(0, 0, themeable.Bounds.Width - 13, themeable.Bounds.Height)
            End If
            loSource = GetProportionalRect(targetRectangle, image.Size, lbImageLeft, themeable.ScaleMode, 2)
        End If
        Return loSource
    End Function
    ''' <summary>
    ''' Fits image into displayrectangle, always centered and never image-left. Unscaled, the
    ''' offsets come only from displayrectangle's width and height, so its X and Y are not added.
    ''' Scaled, GetProportionalRect adds them.
    ''' </summary>
    Public Shared Function GetImageRect(ByVal image As Image, ByVal themeable As IImageThemeable, ByVal displayrectangle As Rectangle) As Rectangle
        Dim loSource As Rectangle = New Rectangle()

        Dim lbDropDown As Boolean = IsDropDownItem(themeable)

        If themeable.ScaleMode = ImageScaleMode.None Then
            loSource = New Rectangle(CInt((displayrectangle.Width - image.Width) / 2), CInt((displayrectangle.Height - image.Height) / 2), image.Width, image.Height)
        Else
            loSource = GetProportionalRect(displayrectangle, image.Size, False, themeable.ScaleMode, 2)
        End If
        Return loSource
    End Function

    ''' <summary>
    ''' True only when item is a ToolStripMenuItem or derives from one; Nothing or any other type
    ''' gives False.
    ''' </summary>
    Public Shared Function IsMenuItem(ByVal item As Object) As Boolean
        Dim lbRet As Boolean = False
        Try
            If item IsNot Nothing Then
                Dim loItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
                If loItem IsNot Nothing Then
                    lbRet = True
                End If
            End If
        Catch ex As Exception
            ErrorTrace("Draw::IsMenuItem Error: {0}", ex)
        End Try
        Return lbRet
    End Function
    ''' <summary>
    ''' True when item is a ToolStripDropDownItem or derives from one, which includes
    ''' ToolStripMenuItem. The GetImageRect overloads use it to leave out 13 px, and IsItemImageLeft
    ''' uses it to force left placement.
    ''' </summary>
    Public Shared Function IsDropDownItem(ByVal item As Object) As Boolean
        Dim lbRet As Boolean = False
        Try
            If item IsNot Nothing Then
                Dim loItem As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
                If loItem IsNot Nothing Then
                    lbRet = True
                End If
            End If
        Catch ex As Exception
            ErrorTrace("Draw::IsDropDownItem Error: {0}", ex)
        End Try
        Return lbRet
    End Function
    ''' <summary>
    ''' Decides left placement from a ToolStripItem's display style. ImageAndText is left, and so is
    ''' any drop-down item whatever its style. The Image style is left only when ImageAlign is in
    ''' the left column. Text, None and objects that are not ToolStripItems give False.
    ''' </summary>
    Public Shared Function IsItemImageLeft(ByVal item As IToolStripItemThemeable) As Boolean
        Dim lbImageLeft As Boolean = False
        Try
            If item IsNot Nothing Then
                Dim loItem As ToolStripItem = TryCast(item, ToolStripItem)
                If loItem IsNot Nothing Then
                    If loItem.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText OrElse IsDropDownItem(item) Then
                        lbImageLeft = True
                    ElseIf loItem.DisplayStyle = ToolStripItemDisplayStyle.Image Then
                        Select Case loItem.ImageAlign
                            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                                lbImageLeft = True
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorTrace("Draw::IsItemImageLeft Error: {0}", ex)
        End Try
        Return lbImageLeft
    End Function
    ''' <summary>
    ''' Returns a color 20 lower on each channel, floored at 0, and fully opaque because the
    ''' three-argument FromArgb drops the source alpha. An empty color gives White. Example: (30,
    ''' 10, 200) becomes (10, 0, 180).
    ''' </summary>
    Public Shared Function GetHighlightColor(ByVal poColor As Color) As Color
        Dim lcRet As Color = Color.White

        If Not poColor.IsEmpty Then
            lcRet = Color.FromArgb(Math.Max(poColor.R - 20, 0), Math.Max(poColor.G - 20, 0), Math.Max(poColor.B - 20, 0))
        End If

        Return lcRet
    End Function
    ''' <summary>
    ''' Returns a new bitmap of the same size in which pixels take color's RGB but keep their own
    ''' alpha, so the image's shape and soft edges survive in one color. Fully transparent pixels
    ''' are copied unchanged. With targetmonocrome, only pixels whose RGB is exactly 153, 153, 153
    ''' are recolored and all others are copied as they are. The caller owns the returned bitmap. A
    ''' null image or any error gives Nothing.
    ''' </summary>
    Public Shared Function GetMonocromeImage(ByVal image As Image, ByVal color As Color, Optional ByVal targetmonocrome As Boolean = False) As Image
        Dim loRet As Image = Nothing
        Dim bmpRet As Bitmap = Nothing
        Try
            If image IsNot Nothing Then
                ' Copy the source image into a bitmap
                Using bmp As Bitmap = New Bitmap(image)
                    ' Create the result bitmap
                    bmpRet = New Bitmap(bmp.Width, bmp.Height, bmp.PixelFormat)
                    ' Set pixels
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim z As Color = Nothing
                    ' The copy made from image is read column by column, and bmpRet matches its
                    ' size and pixel format; the copy is disposed when the Using block ends.
                    For x = 0 To bmp.Width - 1
                        For y = 0 To bmp.Height - 1
                            z = bmp.GetPixel(x, y)
                            If targetmonocrome Then
                                If z.R = 153 AndAlso z.G = 153 AndAlso z.B = 153 Then
                                    If z.A <> 0 Then
                                        ' Example: a pixel (A 128, R 153, G 153, B 153) with color
                                        ' Red becomes (128, 255, 0, 0).
                                        Dim loBrush As Color = Color.FromArgb(z.A, color)
                                        bmpRet.SetPixel(x, y, loBrush)
                                    Else
                                        bmpRet.SetPixel(x, y, z)
                                    End If
                                Else
                                    bmpRet.SetPixel(x, y, z)
                                End If
                            Else
                                If z.A <> 0 Then
                                    Dim loBrush As Color = Color.FromArgb(z.A, color)
                                    bmpRet.SetPixel(x, y, loBrush)
                                Else
                                    bmpRet.SetPixel(x, y, z)
                                End If
                            End If
                        Next y
                    Next x
                    ' Assigned only after every pixel is written, so the Catch can recognize a
                    ' half-built bitmap (loRet still Nothing) and dispose it.
                    loRet = bmpRet
                End Using
            End If
        Catch ex As Exception
            If loRet Is Nothing AndAlso bmpRet IsNot Nothing Then
                bmpRet.Dispose()
            End If
            ErrorTrace("Draw::GetGrayScaleImage Error: {0}", ex)
        End Try
        Return loRet
    End Function
    ''' <summary>
    ''' Adjusts forecolor so it stays readable on backcolor, comparing luminances on a 0 to 1 scale.
    ''' When they are within 0.2, a dark forecolor (under 0.5) is lightened by 100, or 60 if
    ''' disabled. A light one is darkened by 100, or 140 if disabled. With enough contrast an
    ''' enabled forecolor is returned as is. A disabled one becomes backcolor darkened by 40 when
    ''' forecolor's luminance is under 0.6, otherwise lightened by 40.
    ''' </summary>
    Public Shared Function GetContrastForeColor(ByVal forecolor As Color, ByVal backcolor As Color, ByVal enabled As Boolean) As Color
        Dim loRet As Color = forecolor
        Try
            ' Color.Equals also compares known-color identity, so only Color.Transparent itself
            ' skips the adjustment. An ARGB color with zero alpha is still processed.
            If Not backcolor.Equals(Color.Transparent) Then
                Dim lnLumForeColor As Double = (0.299 * loRet.R + 0.587 * loRet.G + 0.114 * loRet.B) / 255
                Dim lnLumBackColor As Double = (0.299 * backcolor.R + 0.587 * backcolor.G + 0.114 * backcolor.B) / 255
                ' Example: black (luminance 0) on (30, 30, 30) (luminance about 0.118) differs by
                ' less than 0.2. Black counts as dark, so the enabled result is
                ' GetLightenedColor(black, 100) = (100, 100, 100).
                If Math.Abs(lnLumBackColor - lnLumForeColor) < 0.2 Then           ''if contrast is less than 20%
                    If (1 - lnLumForeColor) > 0.5 Then
                        If Not enabled Then
                            loRet = Draw.GetLightenedColor(forecolor, 60)
                        Else
                            loRet = Draw.GetLightenedColor(forecolor, 100)
                        End If
                    Else
                        If Not enabled Then
                            loRet = Draw.GetDarkenedColor(forecolor, 140)
                        Else
                            loRet = Draw.GetDarkenedColor(forecolor, 100)
                        End If
                    End If
                Else
                    If Not enabled Then
                        If (1 - lnLumForeColor) > 0.4 Then
                            loRet = Draw.GetDarkenedColor(backcolor, 40)
                        Else
                            loRet = Draw.GetLightenedColor(backcolor, 40)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorTrace("Draw::GetContrastForeColor Error: {0}", ex)
        End Try
        Return loRet
    End Function
    ''' <summary>
    ''' Returns backcolor darkened by amt. If that changes luminance by less than 0.2 and leaves a
    ''' dark result (luminance under 0.5), backcolor lightened by amt is returned instead. Example:
    ''' (20, 20, 20) with amt 30 darkens to (0, 0, 0), a change of about 0.078 that is also dark, so
    ''' the result is (50, 50, 50).
    ''' </summary>
    Public Shared Function GetHighlightBackColor(ByVal backcolor As Color, ByVal amt As Integer) As Color
        Dim loRet As Color = backcolor
        Try
            Dim lnLumOriginal As Double = (0.299 * backcolor.R + 0.587 * backcolor.G + 0.114 * backcolor.B) / 255
            loRet = Draw.GetDarkenedColor(backcolor, amt)
            Dim lnLum2 As Double = (0.299 * loRet.R + 0.587 * loRet.G + 0.114 * loRet.B) / 255
            If Math.Abs(lnLumOriginal - lnLum2) < 0.2 Then           ''if contrast is less than 20%
                If (1 - lnLum2) > 0.5 Then
                    loRet = Draw.GetLightenedColor(backcolor, amt)
                End If
            End If
        Catch ex As Exception
            ErrorTrace("Draw::GetHighlightBackColor Error: {0}", ex)
        End Try
        Return loRet
    End Function

    ''' <summary>
    ''' Adds amount to each RGB channel, capped at 255, keeping alpha. The blue and green locals
    ''' hold the G and B results and are passed to FromArgb in that order, so each channel keeps its
    ''' own value. A negative amount that takes a channel below 0 makes FromArgb throw; the error is
    ''' traced and color is returned unchanged.
    ''' </summary>
    Public Shared Function GetLightenedColor(ByVal color As Color, ByVal amount As Integer) As Color
        Dim loRet As Color = color
        Try
            Dim red As Integer = 0
            Dim green As Integer = 0
            Dim blue As Integer = 0
            With color
                red = Math.Min(255, .R + amount)
                blue = Math.Min(255, .G + amount)
                green = Math.Min(255, .B + amount)
            End With
            loRet = Color.FromArgb(color.A, red, blue, green)
        Catch ex As Exception
            ErrorTrace("Draw::GetLightenedColor Error: {0}", ex)
        End Try
        Return loRet
    End Function
    ''' <summary>
    ''' Subtracts amount from each RGB channel, clamped to 0..255 at both ends, keeping alpha, so a
    ''' negative amount lightens without throwing. Example: (120, 60, 10) with amount 40 gives (80,
    ''' 20, 0).
    ''' </summary>
    Public Shared Function GetDarkenedColor(ByVal color As Color, ByVal amount As Integer) As Color
        Dim loRet As Color = color
        Try
            Dim red As Integer = 0
            Dim green As Integer = 0
            Dim blue As Integer = 0
            With color
                red = Math.Max(Math.Min(255, .R - amount), 0)
                green = Math.Max(Math.Min(255, .G - amount), 0)
                blue = Math.Max(Math.Min(255, .B - amount), 0)
            End With
            loRet = Color.FromArgb(color.A, red, green, blue)
        Catch ex As Exception
            ErrorTrace("Draw::GetDarkenedColor Error: {0}", ex)
        End Try
        Return loRet
    End Function
    ''' <summary>
    ''' Subtracts amt from each channel with a floor of 0, keeping alpha. There is no upper clamp
    ''' and no Try, so a negative amt that pushes a channel past 255 throws to the caller.
    ''' DrawButtonImageAndText uses 20 for the hover color.
    ''' </summary>
    Public Shared Function Darken(ByVal c As Color, ByVal amt As Integer) As Color
        c = Color.FromArgb(c.A, Math.Max(0, c.R - amt), Math.Max(0, c.G - amt), Math.Max(0, c.B - amt))
        Return c
    End Function
    ''' <summary>
    ''' Scales each channel by 1 - pct, rounding with CInt and keeping alpha. pct 0.25 turns 200
    ''' into 150, and a pct of 1 or more gives black. A negative pct can push a channel past 255,
    ''' which FromArgb rejects with an exception.
    ''' </summary>
    Public Shared Function Darken(ByVal c As Color, ByVal pct As Single) As Color
        c = Color.FromArgb(c.A, CInt(Math.Max(0, c.R * (1.0F - pct))), CInt(Math.Max(0, c.G * (1.0F - pct))), CInt(Math.Max(0, c.B * (1.0F - pct))))
        Return c
    End Function
    ''' <summary>
    ''' Adds amt to each channel with a ceiling of 255, keeping alpha. DrawButtonImageAndText uses
    ''' 20 and 40 to derive the pressed and checked colors from a dynamic back color.
    ''' </summary>
    Public Shared Function Lighten(ByVal c As Color, ByVal amt As Integer) As Color
        c = Color.FromArgb(c.A, Math.Min(255, c.R + amt), Math.Min(255, c.G + amt), Math.Min(255, c.B + amt))
        Return c
    End Function

    ''' <summary>
    ''' Draws only the check mark, in the theme's editor font color or its disabled variant, at
    ''' fixed offsets from rect's top-left corner rather than its center. Each of the two strokes is
    ''' drawn twice, one pixel apart vertically, to make it 2 px thick. The mark runs from (4, 7)
    ''' down to (7, 10), then up to (12, 5), relative to rect. A null Graphics draws nothing.
    ''' </summary>
    Public Shared Sub DrawCheck(ByVal g As Graphics, ByVal rect As Rectangle, ByVal enabled As Boolean)
        If g Is Nothing Then
            Return
        End If

        Dim checkBoxSize As Size = New Size(13, 13)
        Dim imageRect As Rectangle = New Rectangle(rect.Location.X + CInt((rect.Width - 13) / 2), rect.Location.Y + CInt(((rect.Height - 13) / 2)), 13, 13)
        Dim boxRect As Rectangle = New Rectangle(rect.Location.X + CInt((rect.Width - 13) / 2), rect.Location.Y + CInt(((rect.Height - 13) / 2)), 12, 12)

        Dim linecolor As Color = Theme.Instance.Styles.EditorDisplay.FontColor
        If Not enabled Then
            linecolor = Theme.Instance.Styles.EditorDisabledDisplay.FontColor
        End If

        Using myLinePen As Pen = New Pen(linecolor)
            'Draw Check
            g.DrawLine(myLinePen, New Point((4 + rect.X), (7 + rect.Y)), New Point((7 + rect.X), (10 + rect.Y)))
            g.DrawLine(myLinePen, New Point((4 + rect.X), (8 + rect.Y)), New Point((7 + rect.X), (11 + rect.Y)))

            g.DrawLine(myLinePen, New Point((7 + rect.X), (10 + rect.Y)), New Point(12 + rect.X, (5 + rect.Y)))
            g.DrawLine(myLinePen, New Point((7 + rect.X), (11 + rect.Y)), New Point(12 + rect.X, (6 + rect.Y)))
        End Using
    End Sub

    ''' <summary>
    ''' Fills a 13x13 square centered in rect with the theme editor back color and outlines it. When
    ''' checked, it draws the same mark as DrawCheck. The outline is given 12x12 because
    ''' DrawRectangle covers the right and bottom edges too, so the stroke matches the 13x13 fill.
    ''' The mark is placed from rect's top-left, not from the centered box, so it lands inside the
    ''' box when rect is about 13x13.
    ''' </summary>
    Public Shared Sub DrawCheckBox(ByVal g As Graphics, ByVal rect As Rectangle, ByVal [checked] As Boolean, ByVal enabled As Boolean)
        If g Is Nothing Then
            Return
        End If

        Dim checkBoxSize As Size = New Size(13, 13)
        Dim imageRect As Rectangle = New Rectangle(rect.Location.X + CInt((rect.Width - 13) / 2), rect.Location.Y + CInt(((rect.Height - 13) / 2)), 13, 13)
        Dim boxRect As Rectangle = New Rectangle(rect.Location.X + CInt((rect.Width - 13) / 2), rect.Location.Y + CInt(((rect.Height - 13) / 2)), 12, 12)

        Dim linecolor As Color = Theme.Instance.Styles.EditorDisplay.FontColor
        If Not enabled Then
            linecolor = Theme.Instance.Styles.EditorDisabledDisplay.FontColor
        End If

        Using wb As SolidBrush = New SolidBrush(Theme.Instance.Styles.EditorDisplay.BackColor)
            Using myLinePen As Pen = New Pen(linecolor)
                g.FillRectangle(wb, imageRect)
                g.DrawRectangle(myLinePen, boxRect)
                If [checked] Then
                    'Draw Check

                    g.DrawLine(myLinePen, New Point((4 + rect.X), (7 + rect.Y)), New Point((7 + rect.X), (10 + rect.Y)))
                    g.DrawLine(myLinePen, New Point((4 + rect.X), (8 + rect.Y)), New Point((7 + rect.X), (11 + rect.Y)))

                    g.DrawLine(myLinePen, New Point((7 + rect.X), (10 + rect.Y)), New Point(12 + rect.X, (5 + rect.Y)))
                    g.DrawLine(myLinePen, New Point((7 + rect.X), (11 + rect.Y)), New Point(12 + rect.X, (6 + rect.Y)))
                End If
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Maps a market mode to a status color: named colors under the classic theme, explicit RGB
    ''' values otherwise. Both branches group modes exactly as GetMarketModeImageResource does, so a
    ''' new MarketMode member belongs in all three Select blocks. Any mode not listed falls to the
    ''' red Case Else, and the suspension and halt group is black under both themes.
    ''' </summary>
    Public Shared Function GetMarketModeColor(ByVal peMode As MarketMode) As Color
        ' get the color
        If Theme.Instance.IsClassicTheme() Then
            Select Case peMode
                Case MarketMode.CallAuction, MarketMode.CAT_CallAuction
                    Return Color.Orange
                Case MarketMode.Open, MarketMode.CAT_Open, MarketMode.AFTMKT
                    Return Color.Green
                Case MarketMode.Closed, MarketMode.CAT_Closed
                    Return Color.Gray
                Case MarketMode.SuspendForNews, MarketMode.TAOP, MarketMode.Halt_LULD
                    Return Color.Black
                Case Else
                    Return Color.Red
            End Select
        Else
            Select Case peMode
                Case MarketMode.CallAuction, MarketMode.CAT_CallAuction
                    Return Color.FromArgb(255, 253, 1)
                Case MarketMode.Open, MarketMode.CAT_Open, MarketMode.AFTMKT
                    Return Color.FromArgb(33, 218, 24)
                Case MarketMode.Closed, MarketMode.CAT_Closed
                    Return Color.FromArgb(153, 153, 153)
                Case MarketMode.SuspendForNews, MarketMode.TAOP, MarketMode.Halt_LULD
                    Return Color.Black
                Case Else
                    Return Color.FromArgb(255, 31, 31)
            End Select
        End If
    End Function
    ''' <summary>
    ''' Picks the 16x16 circle image for a mode, grouped exactly as in GetMarketModeColor; unlisted
    ''' modes get the red circle.
    ''' </summary>
    Public Shared Function GetMarketModeImageResource(ByVal peMode As MarketMode) As PngResource
        Select Case peMode
            Case MarketMode.CallAuction, MarketMode.CAT_CallAuction
                Return PngResource._16x16_yellow_circle
            Case MarketMode.Open, MarketMode.CAT_Open, MarketMode.AFTMKT
                Return PngResource._16x16_green_circle
            Case MarketMode.Closed, MarketMode.CAT_Closed
                Return PngResource._16x16_gray_circle
            Case MarketMode.SuspendForNews, MarketMode.TAOP, MarketMode.Halt_LULD
                Return PngResource._16x16_black_circle
            Case Else
                Return PngResource._16x16_red_circle
        End Select
    End Function
    ''' <summary>
    ''' Paints a whole themed button: background, then either a special symbol or image plus text,
    ''' then the border. Colors start from the button's own properties and are replaced by theme
    ''' colors unless override is set. Next come values derived from BackColorDynamic, then the
    ''' checked colors, and last the pressed or hover back color. The Graphics state is saved first
    ''' and restored in Finally, so the text rendering hint changed below does not leak to the
    ''' caller.
    ''' </summary>
    Public Shared Sub DrawButtonImageAndText(ByVal e As PaintEventArgs, ByVal themeable As IButtonThemeable, ByVal [override] As Boolean)
        Dim loS As Drawing2D.GraphicsState = e.Graphics.Save()
        Try
            If e IsNot Nothing AndAlso themeable IsNot Nothing Then
                Dim lcBackColor As Color = themeable.BackColor
                Dim lcForeColor As Color = themeable.ForeColor
                Dim lcDownBackcolor As Color = themeable.DownBackColor
                Dim lcOverBackcolor As Color = themeable.OverBackColor
                Dim lcCheckedBackcolor As Color = themeable.CheckedBackColor
                Dim lcBorderColor As Color = themeable.BorderColor
                Dim lcCheckedForeColor As Color = themeable.CheckedForeColor

                'if the colors are not overridden use the theme colors
                If Not [override] Then
                    'if backcolor is set then only use the theme backcolor the Button probably embedded on something else
                    If Not themeable.BackColor.Equals(Color.Transparent) Then lcBackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                    lcDownBackcolor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                    lcOverBackcolor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                    lcBorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                    If themeable.Enabled Then
                        lcForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                    Else
                        lcForeColor = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
                    End If
                    lcCheckedBackcolor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
                    lcCheckedForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
                End If

                ' A dynamic back color wins over both theme and button colors: hover is 20 darker,
                ' pressed 20 lighter and checked 40 lighter. Example: (100, 150, 200) gives hover
                ' (80, 130, 180), pressed (120, 170, 220) and checked (140, 190, 240).
                If Not themeable.BackColorDynamic.IsEmpty Then
                    lcBackColor = themeable.BackColorDynamic
                    lcOverBackcolor = Draw.Darken(themeable.BackColorDynamic, 20)
                    lcDownBackcolor = Draw.Lighten(themeable.BackColorDynamic, 20)
                    lcCheckedBackcolor = Draw.Lighten(themeable.BackColorDynamic, 40)
                End If

                If themeable.Checked Then
                    lcBackColor = lcCheckedBackcolor
                    lcForeColor = lcCheckedForeColor
                End If

                ' Applied after the checked colors, so a hovered or pressed checked button shows
                ' the hover or down back color with the checked fore color. Other ButtonState
                ' values keep the back color chosen above.
                Select Case themeable.ButtonState
                    Case ButtonState.Pressed
                        lcBackColor = lcDownBackcolor
                    Case ButtonState.Hover
                        lcBackColor = lcOverBackcolor
                End Select

                'if the colors are overridden and there is no dynamic backcolor then keep the colors readable against the backcolor
                If [override] AndAlso themeable.BackColorDynamic.IsEmpty Then
                    ' The border is adjusted only when the button's final back color equals its
                    ' parent's, that is when it would blend in, and only for a themeable that is
                    ' also a Control. The fore color is adjusted against the back color in every
                    ' case.
                    Dim loControl As Control = TryCast(themeable, Control)
                    If loControl IsNot Nothing Then
                        If loControl.Parent.BackColor.Equals(lcBackColor) Then
                            lcBorderColor = Draw.GetContrastForeColor(lcBorderColor, lcBackColor, themeable.Enabled)
                        End If
                    End If
                    lcForeColor = Draw.GetContrastForeColor(lcForeColor, lcBackColor, themeable.Enabled)
                End If

                Using myPen As Pen = New Pen(lcBorderColor, themeable.BorderWidth)
                    Using foreB As SolidBrush = New SolidBrush(lcForeColor)
                        Using backB As SolidBrush = New SolidBrush(lcBackColor)
                            'fill backcolor
                            If Not lcBackColor.Equals(Color.Transparent) Then
                                ' Clear paints the whole clip area of the Graphics, not just
                                ' DisplayRectangle; a transparent back color skips the fill.
                                e.Graphics.Clear(lcBackColor)
                            End If
                            ' Only these six symbol types go to DrawSpecialButton, which fills
                            ' DisplayRectangle with the back color again before drawing the
                            ' symbol. Every other value, including the other SpecialButtonType
                            ' members, takes the image-and-text path.
                            Select Case themeable.SpecialButton
                                Case SpecialButtonType.UP_TRIANGLE, SpecialButtonType.DOWN_TRIANGLE, SpecialButtonType.CLOSE, SpecialButtonType.CHECK_UP, SpecialButtonType.CHECK_OVERLAY, SpecialButtonType.CLEAR_FILTER
                                    Draw.DrawSpecialButton(e.Graphics, themeable.SpecialButton, lcForeColor, lcBackColor, lcBorderColor, themeable.DisplayRectangle)
                                Case Else
                                    'draw image
                                    Dim loImage As Image = themeable.GetThemeImage()
                                    Dim loTextRect As Rectangle = themeable.DisplayRectangle
                                    If loImage IsNot Nothing Then
                                        ' The rectangle GetImageRect returns is relative to the
                                        ' button and also decides where the text starts.
                                        Dim loSource As Rectangle = Draw.GetImageRect(loImage, themeable)
                                        If themeable.IsImageLeft Then
                                            ' With the image on the left, text starts at the
                                            ' image's right edge and loses the image width, the 3
                                            ' px gap and both border widths. Example:
                                            ' DisplayRectangle width 100, image at X 2 and width
                                            ' 16, border 1. Text starts at 18 and is 100 - 16 - 3
                                            ' - 2 = 79 wide.
                                            loTextRect = New Rectangle(loSource.Right, loTextRect.Y, loTextRect.Width - loSource.Width - Draw.IMAGETEXTPADDING - 2 * themeable.BorderWidth, loTextRect.Height)
                                        End If
                                        If themeable.ScaleMode = ImageScaleMode.None Then
                                            ' Unscaled images are drawn at their own size at
                                            ' loSource's location; scaled ones are stretched to
                                            ' fill loSource.
                                            e.Graphics.DrawImageUnscaled(loImage, loSource)
                                        Else
                                            e.Graphics.DrawImage(loImage, loSource)
                                        End If
                                    End If
                                    'draw text
                                    Dim lcText As String = ""
                                    Dim lnStringFlags As StringFormatFlags
                                    ' With wrapping allowed, only LineLimit is set, so text wraps
                                    ' and only whole lines are shown. Otherwise the flags match
                                    ' those used for measuring in GetItemPreferredSize, giving one
                                    ' unclipped line.
                                    If themeable.AllowWrap Then
                                        lnStringFlags = StringFormatFlags.LineLimit
                                    Else
                                        lnStringFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip
                                    End If
                                    Using stringFormat As StringFormat = New StringFormat(lnStringFlags)
                                        stringFormat.Trimming = StringTrimming.None
                                        stringFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.None
                                        ' Only MiddleCenter and MiddleLeft are honored; every
                                        ' other alignment draws from the top-left of the text
                                        ' rectangle.
                                        If themeable.TextAlign = ContentAlignment.MiddleCenter Then
                                            stringFormat.LineAlignment = StringAlignment.Center
                                            stringFormat.Alignment = StringAlignment.Center
                                        ElseIf themeable.TextAlign = ContentAlignment.MiddleLeft Then
                                            stringFormat.LineAlignment = StringAlignment.Center
                                            stringFormat.Alignment = StringAlignment.Near
                                        Else
                                            stringFormat.LineAlignment = StringAlignment.Near
                                            stringFormat.Alignment = StringAlignment.Near
                                        End If
                                        'if backcolor is set to transparent then use palette for backfill
                                        If lcBackColor.Equals(Color.Transparent) Then
                                            ' SingleBitPerPixel turns off antialiasing, so no edge
                                            ' pixels are blended against a back color that was
                                            ' never painted.
                                            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
                                        End If
                                        e.Graphics.DrawString(themeable.Text, themeable.Font, foreB, loTextRect, stringFormat)
                                    End Using
                            End Select
                            'draw border
                            If themeable.BorderWidth > 0 Then
                                ' Width and height are reduced by 1 because DrawRectangle covers
                                ' the right and bottom edges too; this keeps the whole border
                                ' inside DisplayRectangle.
                                e.Graphics.DrawRectangle(myPen, New Rectangle(themeable.DisplayRectangle.X, themeable.DisplayRectangle.Y, themeable.DisplayRectangle.Width - 1, themeable.DisplayRectangle.Height - 1))
                            End If
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Errors here are written through the global trace switch instead of ErrorTrace, and
            ' the Finally still restores the saved state.
            Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("Draw::DrawButtonImageAndText Error:{0}", ex.ToString()))
        Finally
            e.Graphics.Restore(loS)
        End Try
    End Sub
End Class
