' A borderless popup form that takes its colors from the shared Theme.Instance and keeps them
' current. It subscribes to ThemeChanged in the constructor and unsubscribes when the form closes.
' OnLoad and OnThemeChanged reapply the theme colors and call UpdateDisplay, which forces
' FormBorderStyle.None and a padding of at least miPadding on every side. OnPaint then draws a
' one-pixel border inside that padding. WndProc lets BorderlessFormWndProc handle each message
' first and passes it to the base form only when that call returns False.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Form which respects Theme settings
''' </summary>
Public Class frmThemePopup

	''' <summary>
	''' UpdateDisplay raises any side with less padding than this to this value. Docked children
	''' then stay off the one-pixel border drawn in OnPaint.
	''' </summary>
	Private miPadding As Integer = 1
	Private meLastWindowState As FormWindowState? = Nothing
	''' <summary>
	''' Holds the last client size seen while the window state was Normal.
	''' </summary>
	Private moSize As Size

	Public Sub New()
        MyBase.New()

        ' UserPaint is needed so OnPaint draws the border itself. The double-buffering flags let
        ' that drawing happen off-screen before it is shown.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        Me.UpdateStyles()

        If Not Me.DesignMode Then AddHandler Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
        ' Removing the handler means the shared Theme instance stops holding a delegate to this
        ' closed form and stops calling it.
        If Not Me.DesignMode Then RemoveHandler Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
        MyBase.OnLayout(levent)
        If Not Me.DesignMode Then
            ' Theme colors are reassigned on every layout pass.
            Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        End If
    End Sub

    ''' <summary>
    ''' The setter ignores the value passed in and always stores FlatStyleDisplay.BackColor. As a
    ''' result, the FormDisplay.BackColor assignments in OnLayout, OnLoad and OnThemeChanged end up
    ''' as FlatStyleDisplay.BackColor.
    ''' </summary>
    Public Overrides Property BackColor As Color
        Get
            Return Theme.Instance.Styles.FlatStyleDisplay.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        End Set
    End Property

    ''' <summary>
    ''' Like BackColor, the setter discards the value passed in and stores the theme's
    ''' FlatStyleDisplay font color.
    ''' </summary>
    Public Overrides Property ForeColor As Color
        Get
            Return Theme.Instance.Styles.FlatStyleDisplay.FontColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' A True result means BorderlessFormWndProc consumed the message, so the base handler is
        ' skipped.
        If Not BorderlessFormWndProc.WndProc(Me.Bounds, System.Windows.Forms.Cursor.Position, Me.MinimumSize, m) Then
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Sub UpdateDisplay()
        If Not Me.DesignMode Then
            ' When called from a thread that does not own the window handle, the method queues
            ' itself onto the owning thread and returns without waiting.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf UpdateDisplay))
            Else
                Try
                    Dim loPadding As New Padding(Me.Padding.Left, Me.Padding.Top, Me.Padding.Right, Me.Padding.Bottom)
                    ' Each side is clamped independently. For example, padding (0,5,0,5) becomes
                    ' (1,5,1,5).
                    If Me.Padding.Left < miPadding OrElse Me.Padding.Top < miPadding OrElse Me.Padding.Right < miPadding OrElse Me.Padding.Bottom < miPadding Then
                        loPadding = New Padding(Math.Max(miPadding, Me.Padding.Left), Math.Max(miPadding, Me.Padding.Top), Math.Max(miPadding, Me.Padding.Right), Math.Max(miPadding, Me.Padding.Bottom))
                    End If
                    ' This reads as (FormBorderStyle = None) = False, which is true whenever the
                    ' current style is anything other than None.
                    If Me.FormBorderStyle = FormBorderStyle.None = False Then
                        Me.FormBorderStyle = FormBorderStyle.None
                    End If
                    ' Padding is assigned only when it actually differs, which avoids an extra
                    ' relayout.
                    If Me.Padding.Equals(loPadding) = False Then
                        Me.Padding = loPadding
                    End If
                Catch ex As Exception
                    Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("frmThemePopup::UpdateDisplay Error:{0}", ex.ToString))
                End Try
            End If
        End If
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Not Me.DesignMode Then
            Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        End If
        Me.UpdateDisplay()
    End Sub

    Protected Overridable Sub OnThemeChanged(sender As Object, e As EventArgs)
        ' Updates are skipped while the form is being disposed.
        If Me.Disposing = False Then
            Try
                Me.UpdateDisplay()
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                ' Passing True also invalidates child controls, so they repaint in the new colors.
                Me.Invalidate(True)
            Catch ex As Exception
                Trace.WriteLineIf(goSwitchTrace.TraceError, String.Format("frmThemePopup::OnThemeChanged Error:{0}", ex.ToString))
            End Try
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        ' The Graphics state is saved here and restored in Finally, even if drawing fails.
        Dim loPrevious As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save
        Try
            Try
                Dim loColor As System.Drawing.Color = Color.Empty
                ' Only the currently active form uses the FormActiveDisplay border color.
                If Me Is Form.ActiveForm Then
                    loColor = Theme.Instance.Styles.FormActiveDisplay.BorderColor
                Else
                    loColor = Theme.Instance.Styles.FormDisplay.BorderColor
                End If
                Using loPen As New Pen(loColor)
                    ' The width and height are reduced by one because a one-pixel DrawRectangle
                    ' covers X+Width. For a 200-pixel-wide client area the right edge then lands
                    ' on column 199, the last visible one.
                    e.Graphics.DrawRectangle(loPen, New Rectangle(ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1))
                End Using
            Catch ex As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        Finally
            e.Graphics.Restore(loPrevious)
        End Try
    End Sub

    Private Sub frmThemePopup_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Minimized and maximized sizes are never recorded, so moSize keeps the client size from
        ' the last Normal state.
        If Me.WindowState = FormWindowState.Normal Then
            moSize = New Size(Me.ClientRectangle.Size.Width, Me.ClientRectangle.Size.Height)
        End If
    End Sub
End Class
