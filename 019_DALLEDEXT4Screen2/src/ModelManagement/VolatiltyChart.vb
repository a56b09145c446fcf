Imports System.Drawing.Drawing2D
Imports DALLEDEX.APIPlus

Namespace ModelManagement

    ''' <summary>
    ''' The model builder's volatility chart: the profile's volatility curve over the strikes, its
    ''' knots, and the settlement and live implied volatilities of the last snapshot, with the
    ''' strike and volatility ranges they span.
    ''' </summary>
    Friend Class VolatiltyChart
        Inherits Control

        ''' <summary>
        ''' Replaced by both SetProfile and SetImpliedVolatilities; either list may be Nothing, and
        ''' paint then skips it.
        ''' </summary>
        Private moProfile As VolatilityProfileBase
        Private moSettleVols As SortedList(Of Double, VolatilityItem)
        Private moCurrentVols As SortedList(Of Double, VolatilityItem)
        ''' <summary>
        ''' The plot rectangle starts Margin pixels from the left and Margin \ 2 from the top. This
        ''' leaves room for the volatility labels on the left and the strike labels underneath.
        ''' </summary>
        Private Const Margin As Integer = 30
        ''' <summary>
        ''' The curve is sampled at Samples + 1 evenly spaced strikes, 0 through Samples inclusive,
        ''' so 101 points.
        ''' </summary>
        Private Const Samples As Integer = 100

        Public Sub New()
            ' The plot scales with the control's size, so it is redrawn on every resize; double
            ' buffering keeps those repaints from flickering.
            DoubleBuffered = True
            ResizeRedraw = True
        End Sub

        ''' <summary>Shows the profile, with the implied volatilities of its last snapshot.</summary>
        Public Sub SetProfile(ByVal poProfile As VolatilityProfileBase)
            moProfile = poProfile
            ' Passing Nothing clears the profile but leaves the previous implied volatility lists
            ' in place.
            If poProfile IsNot Nothing Then
                moSettleVols = poProfile.Snapshot.SettlementKnots
                moCurrentVols = poProfile.Snapshot.ElectronicKnots
            End If
            Invalidate()
        End Sub

        Public Sub SetImpliedVolatilities(ByVal poSettles As SortedList(Of Double, VolatilityItem), ByVal poCurrent As SortedList(Of Double, VolatilityItem))
            moSettleVols = poSettles
            moCurrentVols = poCurrent
            Invalidate()
        End Sub

        ''' <summary>Every point to show: knots and implied volatilities.</summary>
        Private Iterator Function GetPoints() As IEnumerable(Of VolatilityItem)
            ' These points set the strike and volatility ranges in OnPaint, so every knot and
            ' implied volatility fits inside the plot.
            If moProfile IsNot Nothing Then
                For Each loItem In moProfile.Config.Knots.Values
                    Yield loItem
                Next
            End If
            For Each loList In {moSettleVols, moCurrentVols}
                If loList IsNot Nothing Then
                    For Each loItem In loList.Values
                        Yield loItem
                    Next
                End If
            Next
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.Clear(BackColor)
            ' For a 400 by 300 control this gives Rectangle(30, 15, 355, 255).
            Dim loPlot As New Rectangle(Margin, Margin \ 2, Width - Margin - Margin \ 2, Height - Margin - Margin \ 2)
            ' A control too small for the margins shows only the cleared background.
            If loPlot.Width <= 0 OrElse loPlot.Height <= 0 Then Return
            Dim loPoints = GetPoints().ToList()
            If loPoints.Count = 0 Then Return

            Dim ldblXMin As Double = loPoints.Min(Function(p) p.StrikeCash), ldblXMax As Double = loPoints.Max(Function(p) p.StrikeCash)
            ' With a single strike the range is widened by 1, so ToScreen never divides by zero.
            If ldblXMax <= ldblXMin Then ldblXMax = ldblXMin + 1
            ' The curve, sampled over the strike range.
            Dim loCurve As New List(Of PointF)
            Dim laCurve As New List(Of Double)
            If moProfile IsNot Nothing AndAlso moProfile.Config.Knots.Count > 0 Then
                For i As Integer = 0 To Samples
                    ' For a strike range of 90 to 110, i = 50 samples the strike 100.
                    Dim ldblX As Double = ldblXMin + (ldblXMax - ldblXMin) * i / Samples
                    Dim ldblVol As Double? = moProfile.VolCalc.GetVolatility(ldblX)
                    ' Strikes where the calculator gives no volatility are skipped, so the line
                    ' joins the neighbouring samples across them.
                    If ldblVol.HasValue Then
                        laCurve.Add(ldblVol.Value)
                        loCurve.Add(New PointF(CSng(ldblX), CSng(ldblVol.Value)))
                    End If
                Next
            End If
            ' The sampled curve also sets the range, so it never runs outside the plot.
            ' Double.MaxValue and Double.MinValue leave the point range unchanged when there is no
            ' curve.
            Dim ldblYMin As Double = Math.Min(loPoints.Min(Function(p) p.Volatility), If(laCurve.Count > 0, laCurve.Min(), Double.MaxValue))
            Dim ldblYMax As Double = Math.Max(loPoints.Max(Function(p) p.Volatility), If(laCurve.Count > 0, laCurve.Max(), Double.MinValue))
            ' A flat set gets a 0.01 span. Then 10% padding is added to each end, so 0.20 to 0.30
            ' becomes 0.19 to 0.31.
            If ldblYMax <= ldblYMin Then ldblYMax = ldblYMin + 0.01
            Dim ldblPad As Double = (ldblYMax - ldblYMin) * 0.1
            ldblYMin -= ldblPad : ldblYMax += ldblPad

            ' Screen Y grows downward, so the highest volatility maps to loPlot.Top and the lowest
            ' to loPlot.Bottom.
            Dim ToScreen = Function(x As Double, y As Double) New PointF(
                CSng(loPlot.Left + (x - ldblXMin) / (ldblXMax - ldblXMin) * loPlot.Width),
                CSng(loPlot.Bottom - (y - ldblYMin) / (ldblYMax - ldblYMin) * loPlot.Height))

            g.SmoothingMode = SmoothingMode.AntiAlias
            Using loAxis As New Pen(ForeColor), loFont As New Font(Font.FontFamily, 7.0F), loBrush As New SolidBrush(ForeColor)
                g.DrawRectangle(loAxis, loPlot)
                g.DrawString(ldblYMax.ToString("0.####"), loFont, loBrush, 0, loPlot.Top)
                g.DrawString(ldblYMin.ToString("0.####"), loFont, loBrush, 0, loPlot.Bottom - 10)
                g.DrawString(ldblXMin.ToString("0.####"), loFont, loBrush, loPlot.Left, loPlot.Bottom + 2)
                Dim sMax As String = ldblXMax.ToString("0.####")
                ' The maximum strike label is right-aligned by its measured width so it ends at
                ' the plot's right edge.
                g.DrawString(sMax, loFont, loBrush, loPlot.Right - g.MeasureString(sMax, loFont).Width, loPlot.Bottom + 2)
            End Using
            ' Graphics.DrawLines needs at least two points.
            If loCurve.Count > 1 Then
                Using loPen As New Pen(Color.RoyalBlue, 2)
                    g.DrawLines(loPen, loCurve.Select(Function(p) ToScreen(p.X, p.Y)).ToArray())
                End Using
            End If
            DrawMarks(g, moSettleVols, Color.Orange, ToScreen)
            DrawMarks(g, moCurrentVols, Color.LimeGreen, ToScreen)
            ' Knots are drawn last so they sit on top of any implied volatility mark at the same
            ' place.
            If moProfile IsNot Nothing Then DrawMarks(g, moProfile.Config.Knots, Color.Red, ToScreen)
        End Sub

        Private Shared Sub DrawMarks(ByVal g As Graphics, ByVal poVols As SortedList(Of Double, VolatilityItem), ByVal poColor As Color, ByVal ToScreen As Func(Of Double, Double, PointF))
            If poVols Is Nothing Then Return
            Using loBrush As New SolidBrush(poColor)
                For Each loItem In poVols.Values
                    Dim pt As PointF = ToScreen(loItem.StrikeCash, loItem.Volatility)
                    ' Each mark is a 6-pixel circle centred on the mapped point.
                    g.FillEllipse(loBrush, pt.X - 3, pt.Y - 3, 6, 6)
                Next
            End Using
        End Sub

    End Class

End Namespace
