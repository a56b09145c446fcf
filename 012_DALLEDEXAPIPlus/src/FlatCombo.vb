' Draws a flat look over a standard combo box: the native control paints first, then a themed
' border, a separator strip and a down-arrow button are drawn over it. WndProc adds this drawing
' on paint, suppresses background and frame painting, and keeps resizing from changing the text or
' selection. The mouse handlers and DropDownClosed track the pointer over the button area and
' repaint only that rectangle. The Simple style skips all of this.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports DALLEDEX.T4Grid

Public Class FlatCombo
	Inherits ComboBox

	Private Const WM_SIZE As Int32 = 5
	Private Const WM_PAINT As Int32 = 15
	Private Const WM_NCPAINT As Int32 = &H85
	Private Const WM_ERASEBKGND As Int32 = 20
	Private Const WM_SETFONT As Int32 = &H30

	Private mButtonState As ButtonState = Nothing

	Public Sub New()
		' UserPaint stays off so the native control still paints itself, and the custom drawing is
		' layered on in WndProc.
		Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.DoubleBuffer, True)
		Me.SetStyle(ControlStyles.UserPaint, False)
		Me.UpdateStyles()
	End Sub

	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		Try
			If (Me.DropDownStyle <> ComboBoxStyle.Simple) Then
				Select Case m.Msg
					Case WM_PAINT
						' Base painting must come first so the flat button and border overwrite
						' the native edges rather than being painted over.
						MyBase.WndProc(m)
						DrawButtonAndBorders()
					Case WM_SIZE, WM_SETFONT
						' the base WndProc code selects the text when resizing the control
						' the selection should only be changed by a user
						Dim savedText As String = Me.Text
						MyBase.WndProc(m)
						' A caret at the end of the saved text is kept and any other position goes
						' back to 0: with text "ABC", caret 3 stays and caret 1 becomes 0.
						If Me.SelectionLength <> 0 Then Me.SelectionLength = 0
						If Me.SelectionStart <> 0 AndAlso Not Me.SelectionStart = savedText.Length Then Me.SelectionStart = 0
						If Me.Text <> savedText Then Me.Text = savedText
					' These messages are swallowed without calling the base, so no native
					' background or frame is drawn under the flat drawing.
					Case WM_ERASEBKGND, WM_NCPAINT
						' nothing here
					Case Else
						MyBase.WndProc(m)
				End Select
			Else
				MyBase.WndProc(m)
			End If
		Catch ex As Exception
			' Errors go to the trace output and are not rethrown.
			Trace.WriteLine("BetterCombo2::WndProc Error: " & ex.ToString, "Error")
		End Try
	End Sub

	Private Sub DrawButtonAndBorders()
		Using g As Graphics = Me.CreateGraphics
			Using br As New SolidBrush(Theme.Instance.Styles.FlatStyleDisplay.BorderColor)
				Using mypen As New Pen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor)
					' For a 120-pixel-wide control this fills a 2-pixel separator at x 101 to 102,
					' just left of the button that starts at x 103.
					g.FillRectangle(br, New Rectangle((Me.ClientRectangle.Width - 19), 0, 2, Me.ClientRectangle.Height))
					Dim buttoncolour As Color = SystemColors.Control
					Draw.DrawSpecialButton(g, SpecialButtonType.Down, SystemColors.ControlText, SystemColors.Control, Color.Black, Me.GetButtonRect)
					g.DrawRectangle(mypen, New Rectangle(0, 0, (Me.ClientRectangle.Width - 1), (Me.ClientRectangle.Height - 1)))
				End Using
			End Using
		End Using
	End Sub

	Private Function GetButtonRect() As Rectangle
		' For a 120 by 21 client area this gives (103, 1, 16, 20).
		Dim rect As New Rectangle((Me.ClientRectangle.Width - 17), 1, 16, (Me.ClientRectangle.Height - 1))
		Return rect
	End Function

	Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
		' The mouse handlers invalidate only the button rectangle, and only when the state
		' actually changes.
		If Not mButtonState.Equals(ButtonState.pushed) Then
			mButtonState = ButtonState.pushed
			Me.Invalidate(Me.GetButtonRect)
		End If
		MyBase.OnMouseDown(mevent)
	End Sub

	Protected Overrides Sub OnMouseEnter(ByVal eventargs As System.EventArgs)
		If Not mButtonState.Equals(ButtonState.highlighted) Then
			mButtonState = ButtonState.highlighted
			Me.Invalidate(Me.GetButtonRect)
		End If
		MyBase.OnMouseEnter(eventargs)
	End Sub

	Protected Overrides Sub OnMouseLeave(ByVal eventargs As System.EventArgs)
		If Not mButtonState.Equals(ButtonState.normal) Then
			mButtonState = ButtonState.normal
			Me.Invalidate(Me.GetButtonRect)
		End If
		MyBase.OnMouseLeave(eventargs)
	End Sub

	Protected Overrides Sub OnMouseMove(ByVal mevent As System.Windows.Forms.MouseEventArgs)
		' Outside the button the state is normal; inside, it is pushed while any mouse button is
		' held and highlighted otherwise.
		Dim newstyle As ButtonState = ButtonState.normal
		If Me.GetButtonRect.Contains(mevent.Location) Then
			If MouseButtons = MouseButtons.None Then
				newstyle = ButtonState.highlighted
			Else
				newstyle = ButtonState.pushed
			End If
		End If
		If Not mButtonState.Equals(newstyle) Then
			mButtonState = newstyle
			Me.Invalidate(Me.GetButtonRect)
		End If
		MyBase.OnMouseMove(mevent)
	End Sub

	Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
		If Not mButtonState.Equals(ButtonState.highlighted) Then
			mButtonState = ButtonState.highlighted
			Me.Invalidate(Me.GetButtonRect)
		End If
		MyBase.OnMouseUp(mevent)
	End Sub

	Private Sub MainCombo_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DropDownClosed
		Dim newstate As ButtonState = ButtonState.normal
		' No event coordinates exist here, so the screen cursor position is converted to client
		' coordinates after the list closes.
		Dim mousepoint As Point = Me.PointToClient(MousePosition)
		Dim r As Rectangle = Me.GetButtonRect
		If r.Contains(mousepoint) Then
			If MouseButtons = MouseButtons.None Then
				newstate = ButtonState.highlighted
			Else
				newstate = ButtonState.pushed
			End If
		End If
		If Not mButtonState.Equals(newstate) Then
			mButtonState = newstate
			Me.Invalidate(r)
		End If
	End Sub

End Class
