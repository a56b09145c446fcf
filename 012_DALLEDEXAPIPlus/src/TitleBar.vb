' Paints a caption bar for its parent form and makes it act as one, with the icon, title text and
' minimize, maximize/restore and close buttons drawn in OnPaint. Mouse handlers keep one shared
' hover/press state and repaint, and DrawButton turns that state plus the cursor position into
' each button's background. A press records its client point and captures the mouse. Later moves
' drag the form unless the press began in the button cluster, and a release fires a button only
' when press and release fall in the same slot. Every window action goes through ParentForm and is
' skipped when there is none.
Option Explicit On
Option Strict Off
Imports System.Drawing.Imaging

Public Class TitleBar
   Inherits UserControl

   ''' <summary>
   ''' Button cluster: a 58-wide block 2 px from the right edge and 1 px in from top and bottom,
   ''' split into three slots with 2-px gaps. These initialisers use the size at construction, and
   ''' OnSizeChanged rebuilds them.
   ''' </summary>
   Private mrectButtons As New Rectangle(Me.Width - 60, 1, 58, Me.Height - 2)
   Private mrectMinimize As New Rectangle(mrectButtons.Left, mrectButtons.Top, mrectButtons.Width / 3 - 2, mrectButtons.Height)
   Private mrectMaxRest As New Rectangle(mrectMinimize.Right + 2, mrectMinimize.Top, mrectMinimize.Width, mrectMinimize.Height)
   Private mrectClose As New Rectangle(mrectMaxRest.Right + 2, mrectMaxRest.Top, mrectMaxRest.Width, mrectMaxRest.Height)
   ''' <summary>
   ''' Stays empty until UpdateIconRect fills it, and it is also the hit area that opens the window
   ''' menu in OnMouseUp.
   ''' </summary>
   Private mrectIcon As New Rectangle(0, 0, 0, 0)
   Private msText As String = ""
   ' Define variables
   Private moMouseDownBackcolor As Color = Color.FromArgb(133, 146, 181)
   Private moMouseOverBackcolor As Color = Color.FromArgb(182, 189, 210)
   Private moBorderColor As Color = Color.FromArgb(128, 128, 128)
   Private mblnMaximizeBox As Boolean = True
   Private mblnMinimizeBox As Boolean = True
   ''' <summary>
   ''' One state for the whole bar, not per button. DrawButton applies it only to the slot under the
   ''' cursor.
   ''' </summary>
   Private mButtonState As ButtonState = ButtonState.Normal
   ''' <summary>
   ''' Client point of the last press, used both as the drag offset and as the press half of the
   ''' click test in OnMouseUp.
   ''' </summary>
   Private moDragPoint As Point

   Public Sub New()
      InitializeComponent()
      ' Every mouse move invalidates the control, so double buffering keeps that redraw from
      ' flickering. ResizeRedraw is needed because text width and button positions depend on the
      ' size.
      Me.DoubleBuffered = True
      Me.SetStyle(ControlStyles.ResizeRedraw, True)
   End Sub

   Private Sub bbMin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      If Me.ParentForm IsNot Nothing Then
         Me.ParentForm.WindowState = FormWindowState.Minimized
      End If
   End Sub

   Private Sub bbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      If Me.ParentForm IsNot Nothing Then
         Me.ParentForm.Close()
      End If
   End Sub

   Private Sub bbRes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      If Me.ParentForm IsNot Nothing Then
         If Me.ParentForm.WindowState = FormWindowState.Maximized Then
            Me.ParentForm.WindowState = FormWindowState.Normal
         ElseIf Me.ParentForm.WindowState = FormWindowState.Normal Then
            Me.ParentForm.WindowState = FormWindowState.Maximized
         End If
      End If
   End Sub

   ''' <summary>
   ''' Toggles between maximized and normal, and a minimized form is left as it is.
   ''' </summary>
   Private Sub TitleBar_DoubleClick(sender As Object, e As System.EventArgs) Handles Me.DoubleClick
      If Me.ParentForm IsNot Nothing Then
         If Me.ParentForm.WindowState = FormWindowState.Maximized Then
            Me.ParentForm.WindowState = FormWindowState.Normal
         ElseIf Me.ParentForm.WindowState = FormWindowState.Normal Then
            Me.ParentForm.WindowState = FormWindowState.Maximized
         End If
      End If
   End Sub

   ''' <summary>
   ''' The title lives in msText and is read by OnPaint. Setting it does not invalidate, so the new
   ''' text appears at the next repaint.
   ''' </summary>
   Public Overrides Property Text() As String
      Get
         Return msText
      End Get
      Set(ByVal value As String)
         msText = value
      End Set
   End Property

   ' Declare properties
   Public Property MouseDownBackcolor() As Color
      Get
         Return moMouseDownBackcolor
      End Get
      Set(ByVal value As Color)
         moMouseDownBackcolor = value
      End Set
   End Property

   Public Property MouseOverBackcolor() As Color
      Get
         Return moMouseOverBackcolor
      End Get
      Set(ByVal value As Color)
         moMouseOverBackcolor = value
      End Set
   End Property

   Public Property BorderColor() As Color
      Get
         Return moBorderColor
      End Get
      Set(ByVal value As Color)
         moBorderColor = value
      End Set
   End Property

   ''' <summary>
   ''' Read by DrawButton, OnMouseUp and the menu, so it hides the maximize glyph, blocks the click
   ''' and disables the menu item. Changing it does not repaint.
   ''' </summary>
   Public Property MaximizeBox() As Boolean
      Get
         Return mblnMaximizeBox
      End Get
      Set(ByVal value As Boolean)
         mblnMaximizeBox = value
      End Set
   End Property

   Public Property MinimizeBox() As Boolean
      Get
         Return mblnMinimizeBox
      End Get
      Set(ByVal value As Boolean)
         mblnMinimizeBox = value
      End Set
   End Property


   Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
      MyBase.OnPaint(e)
      Dim oSavedGraphicsState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save
      Try
         e.Graphics.Clear(Me.BackColor)

         If Me.ParentForm IsNot Nothing Then
            Dim rectText As New Rectangle(1, 1, 0, 0)
            UpdateIconRect()
            If Not (Me.ParentForm.Icon Is Nothing) AndAlso
                  Me.ParentForm.ShowIcon() Then
               e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
               e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
               e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
               e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
               e.Graphics.CompositingMode = Drawing2D.CompositingMode.SourceOver
               e.Graphics.DrawIcon(Me.ParentForm.Icon, mrectIcon)
               ' Restoring drops the high-quality icon settings before the text is drawn. Saving
               ' again leaves a fresh state for the Finally block to restore.
               e.Graphics.Restore(oSavedGraphicsState)
               oSavedGraphicsState = e.Graphics.Save()
            End If
            If Not String.IsNullOrWhiteSpace(Text) Then
               Dim textBox As New SizeF(e.Graphics.MeasureString(Text, Font))
               ' Vertically centres the measured text, one pixel lower, and never above y 1.
               Dim top As Integer = CInt((Height - textBox.Height) / 2.0F) + 1
               ' The text starts 4 px right of the icon and leaves room for the icon, buttons and
               ' 15 px. At width 468 with a 22-wide icon, that is 468 - 22 - 58 - 15 = 373.
               rectText = New Rectangle(mrectIcon.Right + 4, CInt(Math.Max(1, top)), Width - mrectIcon.Width - mrectButtons.Width - 15, Height - 2)
               Using brush As SolidBrush = New SolidBrush(ForeColor)
                  Using format As StringFormat = New StringFormat(StringFormatFlags.NoClip Or StringFormatFlags.NoWrap Or StringFormatFlags.FitBlackBox)
                     format.Trimming = StringTrimming.None
                     format.LineAlignment = StringAlignment.Center
                     format.Alignment = StringAlignment.Near
                     ' This later assignment replaces None, so overlong titles end in an ellipsis.
                     format.Trimming = StringTrimming.EllipsisCharacter
                     e.Graphics.DrawString(Text, Font, brush, rectText, format)
                  End Using
               End Using
            End If

            'Draw minimize button
            DrawButton(e.Graphics, SpecialButtonType.FormMinimize,
                       mrectMinimize)

            'Draw restore or maximize button
            If (Me.ParentForm.WindowState = FormWindowState.Maximized) Then
               DrawButton(e.Graphics, SpecialButtonType.FormUnmaximize,
                          mrectMaxRest)
            Else
               DrawButton(e.Graphics, SpecialButtonType.FormMaximize,
                          mrectMaxRest)
            End If

            'Draw close button
            DrawButton(e.Graphics, SpecialButtonType.FormClose,
                       mrectClose)
         End If
      Catch ex As Exception
         Trace.WriteLine(ex.ToString())
      Finally
         e.Graphics.Restore(oSavedGraphicsState)
      End Try
   End Sub

   ''' <summary>
   ''' The background is the theme's down or over colour only when the cursor is inside this slot.
   ''' Otherwise, or with no parent form (cursor taken as 0,0), it is the plain theme colour.
   ''' </summary>
   Private Sub DrawButton(ByVal graphics As System.Drawing.Graphics,
                          ByVal button As SpecialButtonType,
                          ByVal rect As Rectangle)
      Dim oBackground As Color = BackColor
      Dim oForeground As Color = Color.Black
      Dim pntCurrentMousePosition As New Point(0, 0)

      If Not (ParentForm Is Nothing) Then
         pntCurrentMousePosition = PointToClient(MousePosition)
      End If

      If rect.Contains(pntCurrentMousePosition) Then
         Select Case mButtonState
            Case ButtonState.Down
               oBackground = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
            Case ButtonState.Over
               oBackground = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
            Case Else
               oBackground = Theme.Instance.Styles.FlatStyleDisplay.BackColor
         End Select
      Else
         oBackground = Theme.Instance.Styles.FlatStyleDisplay.BackColor
      End If
      oForeground = Theme.Instance.Styles.FlatStyleDisplay.BorderColor

      ' Only the minimize and maximize glyphs obey their flags. Unmaximize and close always draw,
      ' so a maximized form always shows restore.
      Dim buttonVisible As Boolean = False
      'Check for enabled
      If (button = SpecialButtonType.FormMinimize) Then
         If MinimizeBox Then buttonVisible = True
      ElseIf (button = SpecialButtonType.FormMaximize) Then
         If MaximizeBox Then buttonVisible = True
      Else
         buttonVisible = True
      End If

      If buttonVisible Then
         Draw.DrawSpecialButton(graphics, button, ForeColor, oBackground, oForeground, rect)
      End If
   End Sub

   ''' <summary>
   ''' Computed once, only while empty and the form shows its icon. It scales the icon to fit the
   ''' display area with aspect kept, then shrinks it 2 px. For example, a 24-high bar and a 32x32
   ''' icon give scale 0.75 and a 22x22 rect at (1,1).
   ''' </summary>
   Private Sub UpdateIconRect()
      If mrectIcon.IsEmpty Then
         If (Me.ParentForm IsNot Nothing) AndAlso
                (Me.ParentForm.ShowIcon) Then
            ' Update frame icon: Draw scaled
            Dim scaleX As Single = DisplayRectangle.Width / ParentForm.Icon.Width
            Dim scaleY As Single = DisplayRectangle.Height / ParentForm.Icon.Height
            Dim scale As Single = Math.Min(scaleX, scaleY)
            Dim scaleHeight As Single = ParentForm.Icon.Height * scale
            Dim scaleWidth As Single = ParentForm.Icon.Width * scale
            mrectIcon = New Rectangle(1,
                                      1,
                                      Int(scaleWidth - 2),
                                      Int(scaleHeight - 2))
         End If
      End If
   End Sub

   Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
      MyBase.OnSizeChanged(e)
      ' Rebuilt on every resize so the cluster stays anchored to the right edge.
      mrectButtons = New Rectangle(Me.Width - 60, 1, 58, Me.Height - 2)
      ' (58 - 4) / 3 is 18, leaving room for the two 2-pixel gaps. At width 468 the buttons start
      ' at x 408, 428 and 448, each 18 high.
      Dim buttonwidth As Integer = (mrectButtons.Width - 4) / 3
      mrectMinimize = New Rectangle(mrectButtons.Left, mrectButtons.Top, buttonwidth, mrectButtons.Height)
      mrectMaxRest = New Rectangle(mrectMinimize.Right + 2, mrectMinimize.Top, buttonwidth, mrectMinimize.Height)
      mrectClose = New Rectangle(mrectMaxRest.Right + 2, mrectMaxRest.Top, buttonwidth, mrectMaxRest.Height)
   End Sub

   ''' <summary>
   ''' Capturing keeps mouse moves arriving after the cursor leaves the bar, which dragging relies
   ''' on.
   ''' </summary>
   Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
      MyBase.OnMouseDown(mevent)
      mButtonState = ButtonState.Down
      Dim pntCurrentMousePosition As Point = PointToClient(MousePosition)
      If ParentForm IsNot Nothing Then
         moDragPoint = pntCurrentMousePosition
         Me.Capture = True
      Else
         Me.moDragPoint = New Point
         Me.Capture = False
      End If
      Invalidate()
   End Sub

   Protected Overrides Sub OnMouseEnter(ByVal eventargs As System.EventArgs)
      MyBase.OnMouseEnter(eventargs)
      mButtonState = ButtonState.Over
      Invalidate()
   End Sub

   Protected Overrides Sub OnMouseLeave(ByVal eventargs As System.EventArgs)
      MyBase.OnMouseLeave(eventargs)
      mButtonState = ButtonState.Normal
      Invalidate()
   End Sub

   Protected Overrides Sub OnMouseMove(ByVal mevent As System.Windows.Forms.MouseEventArgs)
      MyBase.OnMouseMove(mevent)
      ' Down applies only while a mouse button is held inside the bar; outside the bar the state
      ' falls back to Normal.
      If mevent.X < Me.Width And
            mevent.Y < Me.Height And
            mevent.X >= 0 And
            mevent.Y >= 0 Then
         ' Any held mouse button counts as pressed.
         If mevent.Button = Windows.Forms.MouseButtons.None Then
            mButtonState = ButtonState.Over
         Else
            mButtonState = ButtonState.Down
         End If
      Else
         mButtonState = ButtonState.Normal
      End If
      If ParentForm IsNot Nothing Then
         If Me.Capture AndAlso
               Not (mrectButtons.Contains(moDragPoint)) Then
            ' Places the form so the press point stays under the cursor. For example, a press at
            ' (100,10) with the cursor at screen (500,300) moves the form to (400,290).
            Dim desktopLocationPt As New Point((MousePosition.X - Me.moDragPoint.X), (MousePosition.Y - Me.moDragPoint.Y))
            Me.ParentForm.SetDesktopLocation(desktopLocationPt.X, desktopLocationPt.Y)
         End If
      End If
      Invalidate()
   End Sub

   ''' <summary>
   ''' A button fires only if both press and release lie in its slot, so dragging off a button
   ''' cancels it. Select Case True runs the first matching case.
   ''' </summary>
   Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
      MyBase.OnMouseUp(mevent)
      mButtonState = ButtonState.Over
      If Me.ParentForm IsNot Nothing Then
         Dim mousePt As Point = PointToClient(MousePosition)
         Dim closing As Boolean = False
         Select Case True
            Case mrectMinimize.Contains(mousePt) AndAlso
                    mrectMinimize.Contains(moDragPoint)
               If MinimizeBox Then
                  Me.ParentForm.WindowState = FormWindowState.Minimized
               End If
            Case mrectMaxRest.Contains(mousePt) AndAlso
                    mrectMaxRest.Contains(moDragPoint)
               If MaximizeBox Then
                  If (Me.ParentForm.WindowState = FormWindowState.Maximized) Then
                     Me.ParentForm.WindowState = FormWindowState.Normal
                  ElseIf (Me.ParentForm.WindowState = FormWindowState.Normal) Then
                     Me.ParentForm.WindowState = FormWindowState.Maximized
                  End If
               End If
            Case mrectClose.Contains(mousePt) AndAlso
                    mrectClose.Contains(moDragPoint)
               closing = True
               Me.ParentForm.Close()
            ' Clicking the icon opens the window menu at the cursor, converted back to screen
            ' coordinates.
            Case mrectIcon.Contains(mousePt) AndAlso
                    mrectIcon.Contains(moDragPoint)
               cmsMenu.Show(PointToScreen(mousePt))
         End Select
         ' Capture is left untouched after Close, since the form and this control may already be
         ' disposed.
         If Not closing Then
            Me.Capture = False
         End If
      End If
      Invalidate()
   End Sub

   Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
      If Me.ParentForm IsNot Nothing Then
         Me.ParentForm.Close()
      End If
   End Sub

   Private Sub mnuMaximize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMaximize.Click
      If Me.ParentForm IsNot Nothing Then
         Me.ParentForm.WindowState = FormWindowState.Maximized
      End If
   End Sub

   Private Sub mnuMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMinimize.Click
      If Me.ParentForm IsNot Nothing Then
         Me.ParentForm.WindowState = FormWindowState.Minimized
      End If
   End Sub

   Private Sub mnuRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRestore.Click
      If Me.ParentForm IsNot Nothing Then
         Me.ParentForm.WindowState = FormWindowState.Normal
      End If
   End Sub

   ''' <summary>
   ''' Enables menu items to suit the window state. An item not assigned in a branch keeps its
   ''' Enabled value from the previous opening.
   ''' </summary>
   Private Sub cmsMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmsMenu.Opening
      If Me.ParentForm IsNot Nothing Then
         If Me.ParentForm.WindowState = FormWindowState.Maximized Then
            Me.mnuMaximize.Enabled = False
            Me.mnuRestore.Enabled = True
         ElseIf Me.ParentForm.WindowState = FormWindowState.Normal Then
            Me.mnuRestore.Enabled = False
            Me.mnuMaximize.Enabled = MaximizeBox
            Me.mnuMinimize.Enabled = MinimizeBox
         ElseIf Me.ParentForm.WindowState = FormWindowState.Minimized Then
            Me.mnuMinimize.Enabled = False
            Me.mnuRestore.Enabled = True
         End If
      End If
   End Sub
End Class
