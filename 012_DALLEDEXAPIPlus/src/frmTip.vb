''' <summary>
''' A top-most tip sized to its text and centred on its owner. It closes when its timer ticks or
''' when it is clicked.
''' </summary>
Public Class frmTip
    Inherits System.Windows.Forms.Form

    Private mstrText As String
    Private moTextSize As SizeF

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None

    End Sub

    Public Overloads Sub Display(ByVal pOwner As System.Windows.Forms.Form, ByVal pstrText As String, ByVal pInterval As Integer)

        Me.Visible = False
        ' A Timer needs an interval of at least 1. A zero or negative interval, empty text or no
        ' owner shows nothing.
        If pInterval > 0 And pstrText <> "" And Not pOwner Is Nothing Then
            mstrText = pstrText
            Owner = pOwner
            ' This must follow setting mstrText, because PositionDisplay measures that text to
            ' size the tip.
            PositionDisplay()
            Me.TopMost = True

            ' Not modal, so Display returns at once and the timer closes the tip later.
            Show()
            With Timer1
                .Interval = pInterval
                .Start()
            End With
            Me.ForeColor = Theme.Instance.Styles.NoticeDisplay.FontColor
            Me.BackColor = Theme.Instance.Styles.NoticeDisplay.BackColor
        End If
    End Sub

    Private Sub moTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Close()
    End Sub

    Private Sub frmTip_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Hide the tip as soon as it is clicked on
        Close()
    End Sub

    Private Sub frmTip_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim oFont As Font
        Dim oBrush As Brush
        ' Centres the text using the size measured in PositionDisplay.
        Dim oPoint As PointF = New PointF((Me.Width - moTextSize.Width) / 2, (Me.Height - moTextSize.Height) / 2)
        oFont = Me.Font
        oBrush = New SolidBrush(Me.ForeColor)

        e.Graphics.DrawString(mstrText, oFont, oBrush, oPoint)
        oBrush.Dispose()

    End Sub

    Private Sub PositionDisplay()
        Dim oGraphics As Graphics
        Dim iXpos As Integer
        Dim iYpos As Integer
        Dim oWorkingArea As Rectangle
        Dim oNewLocation As Point

        Me.SuspendLayout()

        ' The tip may be displayed on a screen that is different than the screen on which the Owner form is
        ' displayed, so determine which screen to use
        If Not Owner Is Nothing Then
            ' Uses the working area of the screen that holds the owner, so the tip stays on that
            ' screen.
            oWorkingArea = Screen.GetWorkingArea(Owner)
        End If

        oGraphics = CreateGraphics()
        moTextSize = oGraphics.MeasureString(mstrText, Me.Font)
        ' Adds 20 pixels of width and 1 of height to the rounded text size. A 100 x 15 text gives
        ' a 120 x 16 tip.
        Me.Size = New Size(CType(moTextSize.Width, Integer) + 20, CType(moTextSize.Height, Integer) + 1)

        iXpos = CType(Owner.DesktopLocation.X + ((Owner.Width - Me.Width) / 2), Integer)
        iYpos = CType(Owner.DesktopLocation.Y + ((Owner.Height - Me.Height) / 2), Integer)
        ' The tip should be positioned over the center of the form
        oNewLocation = New Point(iXpos, iYpos)

        ' Clamps the tip inside the working area. When it is wider than the area and starts left
        ' of it, it is pinned to the left edge.
        If oNewLocation.X < oWorkingArea.X Then
            oNewLocation.X = oWorkingArea.X
        ElseIf oNewLocation.X + Me.Width > oWorkingArea.Right Then
            oNewLocation.X = oWorkingArea.Right - Me.Width
        End If
        If oNewLocation.Y < oWorkingArea.Y Then
            oNewLocation.Y = oWorkingArea.Y
        ElseIf oNewLocation.Y + Me.Height > oWorkingArea.Bottom Then
            oNewLocation.Y = oWorkingArea.Bottom - Me.Height
        End If

        Me.DesktopLocation = oNewLocation
        oGraphics.Dispose()
        Me.ResumeLayout()
    End Sub

End Class
