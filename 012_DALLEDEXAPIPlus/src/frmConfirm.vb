''' <summary>
''' Shows a themed, owner-attached Yes/No or OK message box and returns whether the user confirmed.
''' Display sets colours and the largest allowed size, then calls PositionDisplay. PositionDisplay
''' measures the title and text, sizes the form, places the buttons and optional suppress checkbox,
''' and clamps the form inside the owner's screen working area. The Paint handler draws the title
''' and text from the sizes PositionDisplay stored. The result flag is set by the Yes button, the
''' Enter key or the Escape key, and dragging the form with the mouse is allowed unless it is docked
''' as a top bar.
''' </summary>
Public Class frmConfirm
    Private mstrText, mstrTitle As String
    ''' <summary>
    ''' Text formats start centred on both axes with no clipping or trimming; PositionDisplay
    ''' switches the horizontal alignment to Near once a string wraps, so wrapped lines read
    ''' left-aligned.
    ''' </summary>
    Private moSF As New StringFormat
    Private moTSF As New StringFormat
    Private moMaxTitleSizeF As SizeF
    Private moMaxTextSizeF As SizeF
    ''' <summary>
    ''' Holds the answer returned by Display; it is reset to False on each call, so closing the form
    ''' any way but Yes or Enter gives False.
    ''' </summary>
    Private mbYes As Boolean = False
    Private mblnOKOnly As Boolean = False
    Private mblnDock As Boolean = False
    ''' <summary>
    ''' Offset of the mouse inside the client area at mouse-down, so the form keeps the same grab
    ''' point while it is dragged.
    ''' </summary>
    Private moDragPoint As New Point

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.SuspendLayout()

        'Add any initialization after the InitializeComponent() call.
        InitializeScreenText()

        moSF.Alignment = StringAlignment.Center
        moSF.FormatFlags = StringFormatFlags.NoClip
        moSF.LineAlignment = StringAlignment.Center
        moSF.Trimming = StringTrimming.None

        moTSF.Alignment = StringAlignment.Center
        moTSF.FormatFlags = StringFormatFlags.NoClip
        moTSF.LineAlignment = StringAlignment.Center
        moTSF.Trimming = StringTrimming.None

        Me.ResumeLayout(False)

    End Sub

    Public Function DisplayTopBar(ByVal pOwner As Form, ByVal pstrText As String, ByVal pstrTitle As String, Optional ByVal pbLocateMouse As Boolean = False) As Boolean
        mblnDock = True
        ' The arguments make a docked, OK-only, non-modal banner; the (0,0) location is ignored
        ' because mblnDock makes PositionDisplay use the top-left corner.
        Me.Display(pOwner, New Point(0, 0), pstrText, pstrTitle, pbLocateMouse, True, False)

    End Function

    Public Function Display(ByVal pOwner As Form, ByVal pstrText As String, _
      ByVal pstrTitle As String, Optional ByVal pbLocateMouse As Boolean = False, _
        Optional ByRef piX As Integer = 0, Optional ByRef piY As Integer = 0, _
        Optional ByVal pblnOKOnly As Boolean = False, _
        Optional ByVal pbModal As Boolean = True, Optional piMaxWidth As Integer = -1,
        Optional ByRef pblnSuppress As Boolean? = Nothing) As Boolean

        Dim mpoint As New Point(piX, piY)
        ' Packs the separate coordinates into a Point so the main overload can report the form's
        ' final centre, then copies it back to the ByRef X and Y.
        Dim mblnReturn As Boolean = Display(pOwner, mpoint, pstrText, pstrTitle, pbLocateMouse, pblnOKOnly, pbModal, piMaxWidth, pblnSuppress)
        piX = mpoint.X
        piY = mpoint.Y
        Return mblnReturn

    End Function
    Public Function Display(ByVal pOwner As Form, ByRef poLocation As Point, ByVal pstrText As String, _
      ByVal pstrTitle As String, Optional ByRef pbLocateMouse As Boolean = False, _
        Optional ByVal pblnOKOnly As Boolean = False, _
        Optional ByVal pbModal As Boolean = True, Optional piMaxWidth As Integer = -1,
        Optional ByRef pblnSuppress As Boolean? = Nothing) As Boolean
        Try
            Me.Visible = False
            mbYes = False
            Me.ForeColor = Theme.Instance.Styles.NoticeDisplay.FontColor
            Me.BackColor = Theme.Instance.Styles.NoticeDisplay.BackColor
            If pblnSuppress.HasValue Then
                chkSuppress.Visible = True
            End If
            ' Maximum title width is piMaxWidth or the working-area width, minus 50; text gets 50
            ' less again. For example, a 1920-pixel area gives 1870 for the title and 1820 for the
            ' text.
            If piMaxWidth > 0 Then
                moMaxTitleSizeF = New SizeF(piMaxWidth - 50, 100)

            Else
                moMaxTitleSizeF = New SizeF(Screen.GetWorkingArea(pOwner).Width - 50, 100)
            End If
            moMaxTextSizeF = New SizeF(moMaxTitleSizeF.Width - 50, 500)
            mblnOKOnly = pblnOKOnly
            ' With empty text or no owner nothing is shown, and the call returns False with the
            ' current form centre.
            If pstrText <> "" And Not pOwner Is Nothing Then
                mstrText = pstrText
                mstrTitle = pstrTitle
                Me.Owner = pOwner
                Me.PositionDisplay(poLocation, pblnSuppress.HasValue)
                If pbLocateMouse = True Then
                    System.Windows.Forms.Cursor.Hide()
                    ' The cursor is moved after PositionDisplay so the centre of the Yes button is
                    ' already at its final screen position.
                    System.Windows.Forms.Cursor.Position = bbYes.PointToScreen(New System.Drawing.Point(bbYes.Width / 2, bbYes.Height / 2))
                    System.Windows.Forms.Cursor.Show()
                End If
                If pbModal Then
                    Me.ShowDialog()

                Else
                    ' Show returns at once, so a non-modal call returns the False set above, not
                    ' the user's choice.
                    Me.TopMost = True
                    Me.Show()

                End If

            End If
            ' Reports the form's centre so a later call can pass it back in and reopen the box in
            ' the same place.
            poLocation = New Point(Me.Left + Me.Width / 2, Me.Top + Me.Height / 2)
            If pblnSuppress.HasValue Then
                pblnSuppress = chkSuppress.Checked
            End If
            Return mbYes

        Catch oEx As Exception
            Trace.WriteLine("frmConfirm::Display Error: " & oEx.ToString, "Error")
        End Try

    End Function

    Private Sub frmConfirm_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Title and text are each centred horizontally within the form, and the text is drawn
        ' directly below the padded title height.
        Dim intTitleLeft As Single = (Me.Width - moTitleSizeF.Width) / 2
        Dim intTextLeft As Single = (Me.Width - moTextSizeF.Width) / 2
        Dim oRectangleTitle As New RectangleF(intTitleLeft, 0, moTitleSizeF.Width, moTitleSizeF.Height)
        Dim oRectangle As New RectangleF(intTextLeft, moTitleSizeF.Height, moTextSizeF.Width, moTextSizeF.Height)
        Dim oBrush As Brush
        'Do Not set the brush in the Designer.
        oBrush = New SolidBrush(MyBase.ForeColor)
        Using oTitleFont As New Font(MyBase.Font, FontStyle.Bold Or FontStyle.Underline)
            e.Graphics.DrawString(mstrTitle, oTitleFont, oBrush, oRectangleTitle, moTSF)
        End Using
        e.Graphics.DrawString(mstrText, MyBase.Font, oBrush, oRectangle, moSF)
        oBrush.Dispose()
    End Sub

    Private moTitleSizeF As SizeF
    Private moTextSizeF As SizeF
    Private mblnTitleWrapped As Boolean
    Private mblnTextWrapped As Boolean
    Private Sub PositionDisplay(ByVal poLocation As Point, ByVal pblnShowSuppress As Boolean)
        Me.SuspendLayout()
        'Makes sure that all objects fit, measures the pixels each take up, etc
        'This function is crucial to showing the right stuff in the right place.
        Dim oTarget As Rectangle
        If Me.Owner Is Nothing Then
            oTarget = Screen.GetWorkingArea(Me)
        Else
            oTarget = Screen.GetWorkingArea(Me.Owner)
        End If
        Dim oGraphics As Graphics = Me.CreateGraphics
        Dim oSize As Size
        Using oTitleFont As New Font(MyBase.Font, FontStyle.Bold Or FontStyle.Underline)
            moTitleSizeF = oGraphics.MeasureString(mstrTitle, oTitleFont, moMaxTitleSizeF, moTSF)
        End Using
        moTitleSizeF.Height += 10 'Add some padding for the bottom 
        ' Wrap check: a padded single line of "B" is the reference height. For example, a 15-pixel
        ' line gives a 25-pixel reference, and a title measuring 30 (40 after padding) counts as
        ' wrapped.
        If moTitleSizeF.Height > oGraphics.MeasureString("B", Me.Font, moMaxTextSizeF, moTSF).Height + 10 Then 'Text wrapped
            mblnTitleWrapped = True
            moTSF.Alignment = StringAlignment.Near
        End If
        moTextSizeF = oGraphics.MeasureString(mstrText, Me.Font, moMaxTextSizeF, moSF)
        moTextSizeF.Height += 10 'Add some padding for the bottom 
        If moTextSizeF.Height > oGraphics.MeasureString("B", Me.Font, moMaxTextSizeF, moSF).Height + 10 Then 'Text wrapped
            mblnTextWrapped = True
            moSF.Alignment = StringAlignment.Near
        End If

        If mblnDock Then
            ' Docked forms span the full working-area width; otherwise the width is the larger of
            ' the two buttons' span and the widest string, plus 20.
            oSize = New Size(oTarget.Size.Width, CInt(moTextSizeF.Height + moTitleSizeF.Height) + 40)
        Else
            Dim intWidth As Integer = Math.Max(bbNo.Left + bbNo.Width - bbYes.Left + 20, _
              Math.Max(CInt(moTextSizeF.Width), CInt(moTitleSizeF.Width)) + 20)
            oSize = New Size(intWidth, CInt(moTextSizeF.Height + moTitleSizeF.Height) + 40)
        End If
        If pblnShowSuppress Then
            ' Adds room for the suppress checkbox, which sits just above the buttons.
            oSize.Height += chkSuppress.Height + 5
        End If
        Me.Size = oSize
        If mblnOKOnly Then
            bbNo.Visible = False
            bbYes.Text = "OK"
            ' Buttons sit 10 pixels above the bottom edge; OK alone is centred, and Yes and No
            ' straddle the middle with a 2-pixel gap.
            bbYes.Top = Me.Size.Height - bbYes.Height - 10
            bbYes.Left = (Me.Width - bbYes.Width) / 2
        Else
            bbYes.Top = Me.Size.Height - bbYes.Height - 10
            bbNo.Top = Me.Size.Height - bbNo.Height - 10
            bbYes.Left = CInt(Me.Size.Width / 2) - bbYes.Width - 1
            bbNo.Left = CInt(Me.Size.Width / 2) + 1
        End If
        If pblnShowSuppress Then
            Me.chkSuppress.Top = bbYes.Top - (chkSuppress.Height + 5)
            Me.chkSuppress.Left = (Me.Size.Width - chkSuppress.Width) / 2
        End If
        Dim l As Integer
        Dim t As Integer

        If mblnDock Then
            l = 0
            t = 0
        ElseIf poLocation.X <> 0 And poLocation.Y <> 0 Then
            l = poLocation.X - Me.Width / 2
            t = poLocation.Y - Me.Height / 2
        Else
            l = Me.Owner.DesktopLocation.X + (Me.Owner.Width - Me.Width) / 2
            t = Me.Owner.DesktopLocation.Y + (Me.Owner.Height - Me.Height) / 2
        End If

        Dim mpoint As New Point(l, t)
        ' Clamps the form inside the working area. For example, with a right edge at 1920, a form
        ' 400 wide at X 1700 moves to 1520.
        If mpoint.X < oTarget.X Then
            mpoint.X = oTarget.X
        ElseIf mpoint.X + Me.Width > oTarget.Right Then
            mpoint.X = oTarget.Right - Me.Width
        End If
        If mpoint.Y < oTarget.Y Then
            mpoint.Y = oTarget.Y
        ElseIf mpoint.Y + Me.Height > oTarget.Bottom Then
            mpoint.Y = oTarget.Bottom - Me.Height
        End If
        Me.DesktopLocation = mpoint
        oGraphics.Dispose()
        Me.ResumeLayout()

    End Sub

    Private Sub bbYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbYes.Click
        mbYes = True
        Me.Close()
    End Sub

    Private Sub bbNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbNo.Click
        Me.Close()
    End Sub

    Private Sub frmConfirm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Not mblnDock Then
            ' Capturing the mouse keeps MouseMove events coming while the button is held, even
            ' when the pointer leaves the form.
            moDragPoint = Me.PointToClient(Control.MousePosition)
            MyBase.Capture = True

        End If

    End Sub

    Private Sub frmConfirm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Not mblnDock Then
            MyBase.Capture = False

        End If

    End Sub

    Private Sub frmConfirm_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Not mblnDock Then

            If MyBase.Capture Then
                ' The new position is the screen mouse position minus the grab offset, so the form
                ' follows the pointer.
                Dim newPoint As New Point(Control.MousePosition.X - moDragPoint.X, Control.MousePosition.Y - moDragPoint.Y)
                Me.SetDesktopLocation(newPoint.X, newPoint.Y)

            End If

        End If
    End Sub

    Protected Sub InitializeScreenText()
        ' Button and checkbox captions are looked up by this form's type, with the English text as
        ' the key.
        Me.bbNo.Text = ResourceManager.GetResourceString(Me.GetType(), "No")
        Me.bbYes.Text = ResourceManager.GetResourceString(Me.GetType(), "Yes")
        Me.chkSuppress.Text = ResourceManager.GetResourceString(Me.GetType(), "Hide this message in the future.")
    End Sub

    Private Sub frmConfirm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Enter accepts and Escape declines, matching the Yes and No buttons.
        Select Case e.KeyCode
            Case Keys.Enter
                mbYes = True
                Me.Close()
            Case Keys.Escape
                mbYes = False
                Me.Close()

        End Select
    End Sub

End Class
