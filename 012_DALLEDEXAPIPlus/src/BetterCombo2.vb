' Draws a flat, themed drop-down combo box. Windows paints the native control first, and the code
' then paints a separator, a drop-down button and a one-pixel border on top of it. WndProc calls
' DrawButtonAndBorders after every WM_PAINT. That method takes its colors from the global Theme or
' from the control's own color properties, and from the current button state. The mouse handlers
' and the DropDownClosed handler keep mButtonState in step with the cursor and invalidate only the
' button area, which brings a new WM_PAINT and a redraw. Simple-style combos skip the custom
' drawing.
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports DALLEDEX.Common

Public Class BetterCombo2
    Inherits ComboBox
    Private Const WM_SIZE As Integer = 5
    Private Const WM_PAINT As Integer = 15
    Private Const WM_NCPAINT As Integer = 133
    Private Const WM_ERASEBKGND As Integer = 20
    Private Const WM_SETFONT As Integer = 48
    Private mblnDisposing As Boolean = False
    Public Sub New()
        MyBase.New()
        ' UserPaint stays off, so the native control still paints itself and the custom drawing is
        ' laid over it from WndProc.
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, False)
        UpdateStyles()
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        mblnDisposing = disposing
        If disposing Then
        End If
    End Sub
    Public Property BorderColor As System.Drawing.Color = Drawing.Color.Black
    Public Property DropDownDownBackColor As System.Drawing.Color = BackColor
    Public Property DropDownOverBackColor As System.Drawing.Color = BackColor
    Public Property DropDownBackColor As System.Drawing.Color = BackColor
    Public Property DropDownForeColor As System.Drawing.Color = ForeColor
    Public Property DropDownDisabledForeColor As System.Drawing.Color = ForeColor

    <DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            Invalidate()
        End Set
    End Property
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    ''' <summary>
    ''' Copies the theme colors into the color properties only when OverrideGlobalFlatStyle is
    ''' false; DropDownDisabledForeColor is left unchanged. Invalidate(True) also repaints child
    ''' windows.
    ''' </summary>
    Public Sub ApplyThemeToCombo()
        If Not mblnOverrideGlobalFlatStyle Then
            BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
            ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            DropDownDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
            DropDownOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
            BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
            DropDownBackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            DropDownForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            Invalidate(True)
        End If
    End Sub
    ''' <summary>
    ''' Any exception is traced and not rethrown. If it happens before MyBase.WndProc runs, that
    ''' message gets no default handling.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            If IsHandleCreated Then
                If DropDownStyle <> ComboBoxStyle.Simple Then
                    Select Case m.Msg
                        Case WM_PAINT
                            ' The native paint must run first because the button and border are
                            ' drawn on top of it. In the other order, the native painting would
                            ' cover them.
                            MyBase.WndProc(m)

                            DrawButtonAndBorders()

                        ' A resize or font change can leave the edit text selected or changed. The
                        ' text is saved before default handling. Afterwards the selection
                        ' collapses to the start unless it is already an empty caret at the end,
                        ' and the saved text is restored if it differs. Example: Text "abc" with
                        ' start 0 and length 3 becomes Select(0, 0).
                        Case WM_SIZE, WM_SETFONT
                            Dim strText As String = Me.Text
                            MyBase.WndProc(m)
                            If Me.SelectionLength <> 0 OrElse Me.SelectionStart <> strText.Length Then Me.Select(0, 0)
                            If Me.Text <> strText Then Me.Text = strText
                        ' Erase and non-client paint messages never reach the base handler, so no
                        ' default erase or frame is drawn and the only border is the one from
                        ' DrawButtonAndBorders.
                        Case WM_ERASEBKGND
                        Case WM_NCPAINT
                        Case Else
                            MyBase.WndProc(m)
                    End Select
                Else
                    MyBase.WndProc(m)
                End If
            Else
                MyBase.WndProc(m)
            End If
        Catch exThis As Exception
            TraceException(TraceLevel.Error, exThis, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Without a Theme instance, the control's own colors are used, and the button background
    ''' switches to the pushed or mouse-over color. With a theme and the override on, the same
    ''' colors are kept, but the border gets a contrast color when the parent's background equals
    ''' the control's. Disabled text then uses DropDownDisabledForeColor. With a theme and no
    ''' override, every color comes from the theme styles.
    ''' </summary>
    Private Sub DrawButtonAndBorders()
        Dim oBorderColor As Color = BorderColor
        Dim oDropDownBackColor = DropDownBackColor
        Select Case mButtonState
            Case ButtonState.Pushed
                oDropDownBackColor = DropDownDownBackColor
            Case ButtonState.MouseOver
                oDropDownBackColor = DropDownOverBackColor
        End Select
        Dim oDropDownForeColor = DropDownForeColor
        If Theme.HasInstance Then
            If mblnOverrideGlobalFlatStyle Then
                If Parent IsNot Nothing Then
                    If Parent.BackColor.Equals(BackColor) Then
                        oBorderColor = Draw.GetContrastForeColor(oBorderColor, BackColor, Enabled)
                    End If
                End If
                If Not Enabled Then oDropDownForeColor = DropDownDisabledForeColor
            Else
                oBorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                If Enabled Then
                    oDropDownForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Else
                    oDropDownForeColor = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
                End If
                oDropDownBackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                Select Case mButtonState
                    Case ButtonState.Pushed
                        oDropDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                    Case ButtonState.MouseOver
                        oDropDownBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                End Select
            End If
        End If
        ' Example for a 120 by 21 client area: the separator fills x 101–102, the button covers x
        ' 103–118, and the border spans 0,0 to 119,20.
        Using oGraphics As Graphics = CreateGraphics()
            Using oBrush As New SolidBrush(oBorderColor)
                Using oPen As New Pen(oBorderColor)
                    oGraphics.FillRectangle(oBrush, New Rectangle(ClientRectangle.Width - 19, 0, 2, ClientRectangle.Height))
                    Draw.DrawSpecialButton(oGraphics, SpecialButtonType.DropDown, oDropDownForeColor, oDropDownBackColor, oBorderColor, GetButtonRect)
                    oGraphics.DrawRectangle(oPen, New Rectangle(0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1))
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The button rectangle sits one pixel inside the right and top edges. Hit-testing and
    ''' repainting both use it, so changing it changes both.
    ''' </summary>
    Private Function GetButtonRect() As Rectangle
        Dim oReturnVal As New Rectangle(ClientRectangle.Width - 17, 1, 16, ClientRectangle.Height - 1)
        Return oReturnVal
    End Function

#Region " Mouse tracking "
    ''' <summary>
    ''' Every handler below invalidates only when this value actually changes, which avoids needless
    ''' repaints.
    ''' </summary>
    Private mButtonState As ButtonState = ButtonState.Normal
    Protected Overrides Sub OnMouseDown(mevent As System.Windows.Forms.MouseEventArgs)
        If Not mButtonState.Equals(ButtonState.Pushed) Then
            mButtonState = ButtonState.Pushed
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseDown(mevent)
    End Sub
    Protected Overrides Sub OnMouseEnter(eventargs As System.EventArgs)
        If Not mButtonState.Equals(ButtonState.MouseOver) Then
            mButtonState = ButtonState.MouseOver
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseEnter(eventargs)
    End Sub
    Protected Overrides Sub OnMouseLeave(eventargs As System.EventArgs)
        If Not mButtonState.Equals(ButtonState.Normal) Then
            mButtonState = ButtonState.Normal
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseLeave(eventargs)
    End Sub
    Protected Overrides Sub OnMouseMove(mevent As System.Windows.Forms.MouseEventArgs)
        ' Outside the button the state is Normal, even while a mouse button is held. Inside it,
        ' the state is Pushed if any button is down and MouseOver otherwise.
        Dim oNewButtonState As ButtonState = ButtonState.Normal
        If GetButtonRect().Contains(mevent.Location) Then
            If MouseButtons = MouseButtons.None Then
                oNewButtonState = ButtonState.MouseOver
            Else
                oNewButtonState = ButtonState.Pushed
            End If
        End If
        If Not mButtonState.Equals(oNewButtonState) Then
            mButtonState = oNewButtonState
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseMove(mevent)
    End Sub
    ''' <summary>
    ''' Release always sets MouseOver, even outside the button; a later move or leave corrects this.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(mevent As System.Windows.Forms.MouseEventArgs)
        If Not mButtonState.Equals(ButtonState.MouseOver) Then
            mButtonState = ButtonState.MouseOver
            Invalidate(GetButtonRect())
        End If
        MyBase.OnMouseUp(mevent)
    End Sub
    ''' <summary>
    ''' The stored state may date from when the list opened, so it is recomputed from the current
    ''' cursor position with the same rule as OnMouseMove.
    ''' </summary>
    Private Sub MainCombo_DropDownClosed(sender As Object, e As System.EventArgs) Handles Me.DropDownClosed
        Dim oNewButtonState As ButtonState = ButtonState.Normal
        Dim oMousePt As Point = PointToClient(MousePosition)
        Dim oButtonRect As Rectangle = GetButtonRect()
        If oButtonRect.Contains(oMousePt) Then
            If MouseButtons = MouseButtons.None Then
                oNewButtonState = ButtonState.MouseOver
            Else
                oNewButtonState = ButtonState.Pushed
            End If
        End If
        If Not mButtonState.Equals(oNewButtonState) Then
            mButtonState = oNewButtonState
            Invalidate(oButtonRect)
        End If
    End Sub
#End Region

End Class
