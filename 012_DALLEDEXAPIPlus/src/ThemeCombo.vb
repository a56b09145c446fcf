' Extends ComboBox so that it draws a flat themed drop-down button and outline over the native
' painting, and keeps its colors tied to the theme's editor display style. For styles other than
' Simple, WndProc suppresses non-client and background painting. It lets the native paint run,
' then overdraws the button and border. It also restores text and selection after resize or font
' messages. The mouse overrides and the DropDownClosed handler track mButtonState and invalidate
' only the button rectangle, so the next paint picks the matching button color. InitLayout
' subscribes to Theme.ThemeChanged and applies the colors at once.
#Region " Imports "

Imports System.Drawing
Imports System.Windows.Forms

Imports DALLEDEX.T4Grid

#End Region

Public Class ThemeCombo
    Inherits ComboBox

#Region " Windows Message Constants "

    Private Const WM_SIZE As Integer = 5
    Private Const WM_PAINT As Integer = 15
    Private Const WM_NCPAINT As Integer = &H85
    Private Const WM_ERASEBKGND As Integer = &H14

    Private Const WM_SETFONT As Integer = &H30

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Chooses the button back color in DrawButtonAndBorders. It is changed only by the mouse
    ''' handlers and the drop-down close handler.
    ''' </summary>
    Private mButtonState As ButtonState = ButtonState.None

#End Region

#Region " Constructors "

    Public Sub New()
        ' UserPaint is off, so the native control still draws itself. The custom drawing is added
        ' after WM_PAINT in WndProc. UpdateStyles applies these bits to the window.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, False)
        UpdateStyles()
    End Sub

#End Region

#Region " Layout Methods "

    Protected Overrides Sub InitLayout()
        MyBase.InitLayout()
        FlatStyle = FlatStyle.Flat
        If Theme.HasInstance Then
            AddHandler Theme.Instance.ThemeChanged, AddressOf Me.OnThemeChanged
        End If
        ' Colors are applied immediately, so the control is themed before any ThemeChanged event
        ' occurs.
        OnThemeChanged(Theme.Instance, EventArgs.Empty)
    End Sub

#End Region

#Region " WNditional Overrides "

    ''' <summary>
    ''' Any exception while handling a message is written to the trace switch and swallowed rather
    ''' than passed on.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            Select Case DropDownStyle
                'If the dropdownstyle is NOT Simple, the text will disappear and the cursor will appear when doing any of the following, 
                'so detect that, and then use this workaround to counteract it
                Case Is <> ComboBoxStyle.Simple
                    Select Case m.Msg
                        ' These messages are not passed to the base handler, so the native border
                        ' and background erase never run.
                        Case WM_NCPAINT, WM_ERASEBKGND
                            'don't do anything here
                        Case WM_PAINT
                            ' The native paint must run first; DrawButtonAndBorders then draws
                            ' over its output.
                            MyBase.WndProc(m)
                            DrawButtonAndBorders()
                        ' The text is saved before the base handler runs and is put back if it
                        ' changed. The selection is collapsed, and the caret goes back to 0 unless
                        ' it was at the end. Example: with "abc" and the caret at 3 it stays at 3,
                        ' but a caret at 1 moves to 0.
                        Case WM_SIZE, WM_SETFONT
                            'save text and selection information before allowing changes
                            Dim strText As String = Text
                            MyBase.WndProc(m)
                            If Not SelectionLength = 0 Then
                                SelectionLength = 0
                            End If
                            If Not SelectionStart = 0 Then
                                If Not SelectionStart = strText.Length Then
                                    SelectionStart = 0
                                End If
                            End If

                            'reset text after changes
                            If Not Text = strText Then
                                Text = strText
                            End If
                        Case Else
                            MyBase.WndProc(m)
                    End Select
                Case Else
                    MyBase.WndProc(m)
            End Select
        Catch loEx As Exception
            Trace.WriteLineIf(goSwitchTrace.TraceError, $"ThemeCombo::WndProc Error: {loEx.ToString()}")
        End Try
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Draws button and borders for the control
    ''' </summary>
    Private Sub DrawButtonAndBorders()
        Using g As Graphics = CreateGraphics()
            Using brush As New SolidBrush(Theme.Instance.Styles.FlatStyleDisplay.BorderColor)
                Using pen As New Pen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor)
                    ' Draws a 2 px strip at Width - 19 that separates the text area from the
                    ' button. The button starts at Width - 17. With a width of 120, the strip
                    ' covers x 101 to 102 and the button starts at 103.
                    g.FillRectangle(brush, New Rectangle(ClientRectangle.Width - 19, 0, 2, ClientRectangle.Height))

                    Dim txtColor As Color = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                    ' Pressed uses the down style's back color and MouseOver uses the over
                    ' style's. Any other state keeps the normal flat display back color.
                    Select Case mButtonState
                        Case ButtonState.Pressed
                            txtColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                        Case ButtonState.MouseOver
                            txtColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                    End Select
                    Draw.DrawSpecialButton(g, SpecialButtonType.ArrowDown, Theme.Instance.Styles.FlatStyleDisplay.FontColor, txtColor, Theme.Instance.Styles.FlatStyleDisplay.BackColor, GetButtonRect)
                    ' Width - 1 and Height - 1 are used because DrawRectangle also paints the
                    ' right and bottom edge pixels.
                    g.DrawRectangle(pen, New Rectangle(0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The button is 16 px wide and ends 1 px inside the right edge. It runs from y = 1 to the
    ''' bottom, matching the area drawn and invalidated for button state changes.
    ''' </summary>
    Private Function GetButtonRect() As Rectangle
        Dim loRect As New Rectangle(ClientRectangle.Width - 17, 1, 16, ClientRectangle.Height - 1)
        Return loRect
    End Function

#End Region

#Region " Theme Methods "

    ''' <summary>
    ''' Skipped while the control is being disposed; errors are traced instead of thrown.
    ''' </summary>
    Private Sub OnThemeChanged(sender As Object, e As EventArgs)
        If Not Disposing Then
            Try
                BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
                ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            Catch loEx As Exception
                Trace.WriteLineIf(goSwitchTrace.TraceError, $"ThemeCombo::OnThemeChanged Error:{loEx.ToString()}")
            End Try
        End If
    End Sub

#End Region

#Region "Color Methods"

    ''' <summary>
    ''' Any BackColor assigned from outside is forced back to the theme's editor color. Setting the
    ''' same value again does not raise the event, so this does not recurse. OnForeColorChanged does
    ''' the same for ForeColor.
    ''' </summary>
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
    End Sub

    Protected Overrides Sub OnForeColorChanged(e As EventArgs)
        MyBase.OnForeColorChanged(e)
        ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
    End Sub

#End Region

#Region "Mouse"

    ''' <summary>
    ''' The state becomes Pressed on any mouse down, even outside the button. OnMouseMove later
    ''' recalculates it from the position.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
        If Not mButtonState.Equals(ButtonState.Pressed) Then
            mButtonState = ButtonState.Pressed
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseDown(mevent)
    End Sub

    Protected Overrides Sub OnMouseEnter(eventargs As EventArgs)
        If Not mButtonState.Equals(ButtonState.MouseOver) Then
            mButtonState = ButtonState.MouseOver
            Invalidate(GetButtonRect)
        End If
        MyBase.OnMouseEnter(eventargs)
    End Sub

    Protected Overrides Sub OnMouseLeave(eventargs As EventArgs)
        If Not mButtonState.Equals(ButtonState.None) Then
            mButtonState = ButtonState.None
            Invalidate(GetButtonRect)
        End If
        MyBase.OnMouseLeave(eventargs)
    End Sub

    ''' <summary>
    ''' The state comes from the pointer position and the mouse buttons: outside the button it is
    ''' None, inside with no buttons down it is MouseOver, and inside with a button down it is
    ''' Pressed.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(mevent As MouseEventArgs)
        Dim loButtonState As ButtonState = ButtonState.None
        If GetButtonRect().Contains(mevent.Location) Then
            If Control.MouseButtons = MouseButtons.None Then
                loButtonState = ButtonState.MouseOver
            Else
                loButtonState = ButtonState.Pressed
            End If
        End If
        If Not mButtonState.Equals(loButtonState) Then
            mButtonState = loButtonState
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseMove(mevent)
    End Sub

    ''' <summary>
    ''' A mouse release always returns to MouseOver, wherever the pointer is.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
        If Not mButtonState.Equals(ButtonState.MouseOver) Then
            mButtonState = ButtonState.MouseOver
            Invalidate(GetButtonRect)
        End If
        MyBase.OnMouseUp(mevent)
    End Sub

    ''' <summary>
    ''' When the list closes, the pointer may be somewhere else. The state is therefore recalculated
    ''' from the current cursor position in client coordinates, using the same rules as OnMouseMove.
    ''' </summary>
    Private Sub MainCombo_DropDownClosed(sender As Object, e As EventArgs) Handles Me.DropDownClosed
        Dim loButtonState As ButtonState = ButtonState.None
        Dim loMouse As Point = PointToClient(MousePosition)
        Dim loRect As Rectangle = GetButtonRect()

        If loRect.Contains(loMouse) Then
            If Control.MouseButtons = MouseButtons.None Then
                loButtonState = ButtonState.MouseOver
            Else
                loButtonState = ButtonState.Pressed
            End If
        End If
        If Not mButtonState.Equals(loButtonState) Then
            mButtonState = loButtonState
            Invalidate(loRect)
        End If
    End Sub

#End Region

End Class
