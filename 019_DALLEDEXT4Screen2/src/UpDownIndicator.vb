' Draws a small up or down arrow on a colored background to show a direction. Each of the three
' properties repaints the control when set and must be set on the GUI thread. OnPaint chooses the
' background color and triangle from the current direction. While the direction is Undefined, the
' control's own BackColor is used and all three triangle points stay at the origin.
Option Strict On
Option Explicit On

Public Class UpDownIndicator

    Public Enum UpDownType
        Undefined
        Up
        Down
    End Enum

    Private meUpDown As UpDownType = UpDownType.Undefined
    Private moUpBackColor As Color
    Private moDownBackColor As Color

    Public Property UpDown() As UpDownType
        Get
            Return meUpDown
        End Get
        Set(ByVal value As UpDownType)
            If InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If

            meUpDown = value
            Invalidate()
        End Set
    End Property

    Public Property UpBackColor() As Color
        Get
            Return moUpBackColor
        End Get
        Set(ByVal value As Color)
            If InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If

            moUpBackColor = value
            Invalidate()
        End Set
    End Property

    Public Property DownBackColor() As Color
        Get
            Return moDownBackColor
        End Get
        Set(ByVal value As Color)
            If InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If

            moDownBackColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        MyBase.OnPaint(e)

        Dim eState As Drawing2D.GraphicsState = e.Graphics.Save()

        Try
            ' The arrow fits a centered square of side iSize, leaving 2 pixels each side
            ' horizontally and 1 vertically. The triangle is iSize wide and iSize/2 tall, starting
            ' iSize/4 below the square's top. For a 20 by 14 control, iSize is 12, iX 4, iY 1 and
            ' iP 3, so the up arrow is (4,10), (10,4), (16,10).
            Dim iSize As Single = Math.Min(Width - 4, Height - 2)
            Dim iX As Single = (Width - iSize) / 2
            Dim iY As Single = (Height - iSize) / 2
            Dim iP As Single = CSng((iSize - (0.5 * iSize)) / 2)
            Dim iQ As Single = iSize / 2
            Dim [iS] As Single = iSize / 2
            Dim oPoints(2) As PointF
            Dim oColor As Color = BackColor

            If meUpDown = UpDownType.Up Then

                'arrow up

                oPoints(0) = New PointF(iX, iY + iP + [iS])
                oPoints(1) = New PointF(iX + iQ, iY + iP)
                oPoints(2) = New PointF(iX + iSize, iY + iP + [iS])

                oColor = moUpBackColor

            ElseIf meUpDown = UpDownType.Down Then

                'arrow down

                oPoints(2) = New PointF(iX, iY + iP)
                ' This is the same triangle flipped, with its base at iY + iP and its tip iS below
                ' it.
                oPoints(1) = New PointF(iX + iQ, iY + iP + [iS])
                oPoints(0) = New PointF(iX + iSize, iY + iP)

                oColor = moDownBackColor

            End If

            ' Setup the graphics context
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            Using oBackBrush As New SolidBrush(oColor)
                ' Only the clip rectangle is filled, and a one-pixel dark gray border is then
                ' drawn just inside the client edge.
                e.Graphics.FillRectangle(oBackBrush, e.ClipRectangle)
            End Using
            e.Graphics.DrawRectangle(Pens.DarkGray, New Rectangle(0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1))

            ' A disabled control draws the arrow in dark gray instead of ForeColor.
            If Enabled Then
                Using oForeBrush As New SolidBrush(ForeColor)
                    e.Graphics.FillPolygon(oForeBrush, oPoints)
                End Using
            Else
                e.Graphics.FillPolygon(Brushes.DarkGray, oPoints)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            ' Restoring the saved state undoes the SmoothingMode change even when drawing threw.
            e.Graphics.Restore(eState)
        End Try
    End Sub

    ''' <summary>
    ''' User painting with ResizeRedraw makes every resize repaint, so the arrow is recomputed for
    ''' the new size.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

End Class
