' Paints a flat themed label the same way the other custom labels do, and also sizes itself when
' docked to the left or right of its parent. OnPaint resolves colors from the global Theme or from
' the label's own colors, lets CustomControlStyle handlers adjust them, and draws the text plus an
' optional border offset by TextPadding. UpdateSize runs after every resize, font change and text
' change. When docked, it sets the width to the text width plus TextPadding and the height to the
' parent's inner height plus TextPadding.
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports DALLEDEX.BaseMath

Public Class BetterLeftDocLabel
    Inherits Label
    Public Delegate Sub CustomControlStyleEventHandler(sender As System.Object, e As CustomControlStyleEventArgs)
    Public Event CustomControlStyle As CustomControlStyleEventHandler
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Forces a borderless, flat Label; any border comes from ShowBorder in OnPaint.
    ''' </summary>
    Protected Overrides Sub InitLayout()
        MyBase.InitLayout()
        BorderStyle = Windows.Forms.BorderStyle.None
        FlatStyle = Windows.Forms.FlatStyle.Flat
    End Sub

    <DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            If Not mblnOverrideGlobalFlatStyle.Equals(value) Then
                mblnOverrideGlobalFlatStyle = value
                Invalidate()
            End If
        End Set
    End Property
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    <DefaultValue(False)>
    Public Property ShowBorder As Boolean
        Get
            Return mblnShowBorder
        End Get
        Set(value As Boolean)
            If Not mblnShowBorder.Equals(value) Then
                mblnShowBorder = value
                Invalidate()
            End If
        End Set
    End Property
    Private mblnShowBorder As Boolean = False
    Public Property BorderColor As Drawing.Color
        Get
            Return moBorderColor
        End Get
        Set(value As Drawing.Color)
            ' Setting the border color from a non-UI thread throws instead of marshalling to the
            ' UI thread.
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            If Not moBorderColor.Equals(value) Then
                moBorderColor = value
                Invalidate()
            End If
        End Set
    End Property
    Private moBorderColor As Drawing.Color = Drawing.Color.FromArgb(128, 128, 128)
    Protected Overrides Sub OnPaint(pevent As System.Windows.Forms.PaintEventArgs)
        ' The saved state is restored in Finally, so changes made during painting do not carry
        ' over.
        Dim oGraphicsState As GraphicsState = pevent.Graphics.Save()
        Try
            Dim oBackColor As Drawing.Color = BackColor
            Dim oForeColor As Drawing.Color = ForeColor
            Dim oBorderColor As Drawing.Color = moBorderColor
            Dim oBorderWidth As Single = 1.0F
            If Not OverrideGlobalFlatStyle Then
                oBackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                oBorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                oForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                If Enabled Then
                    oForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Else
                    oForeColor = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
                End If
            End If
            If OverrideGlobalFlatStyle Then
                oForeColor = Draw.GetContrastForeColor(oForeColor, oBackColor, Enabled)
            End If
            ' The border gets a contrast color when ShowBorder is on, or with the override when
            ' the parent's background equals the label's.
            If ShowBorder OrElse (OverrideGlobalFlatStyle AndAlso Parent.BackColor.Equals(BackColor)) Then
                oBorderColor = Draw.GetContrastForeColor(oBorderColor, oBackColor, Enabled)
            End If
            Dim renderEventArgs = New CustomControlStyleEventArgs() With {
                .BackColor = oBackColor,
                .ForeColor = oForeColor,
                .BorderColor = oBorderColor,
                .BorderWidth = oBorderWidth
                }
            ' Subscribers may change any of the four values. Whatever they leave in the arguments
            ' is what gets drawn, and with no subscribers the resolved values pass through
            ' unchanged.
            RaiseEvent CustomControlStyle(Me, renderEventArgs)

            oBackColor = renderEventArgs.BackColor
            oForeColor = renderEventArgs.ForeColor
            oBorderColor = renderEventArgs.BorderColor
            oBorderWidth = renderEventArgs.BorderWidth

            Using oPen As New Pen(oBorderColor, oBorderWidth)
                Using oFont As New SolidBrush(oForeColor)
                    Using oBrush As New SolidBrush(oBackColor)
                        pevent.Graphics.Clear(oBackColor)

                        If Not String.IsNullOrEmpty(Text) Then
                            Using oFormat As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip)
                                oFormat.Trimming = StringTrimming.None
                                oFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.None

                                ' Only MiddleCenter and MiddleLeft are honoured; every other
                                ' TextAlign value is drawn at the top-left.
                                If Me.TextAlign = ContentAlignment.MiddleCenter Then
                                    oFormat.LineAlignment = StringAlignment.Center
                                    oFormat.Alignment = StringAlignment.Center
                                ElseIf Me.TextAlign = ContentAlignment.MiddleLeft Then
                                    oFormat.LineAlignment = StringAlignment.Center
                                    oFormat.Alignment = StringAlignment.Near
                                Else
                                    oFormat.LineAlignment = StringAlignment.Near
                                    oFormat.Alignment = StringAlignment.Near
                                End If
                                pevent.Graphics.DrawString(Text, MyBase.Font, oFont, DisplayRectangle, oFormat)
                            End Using
                        End If
                        If ShowBorder Then
                            ' Only the border is shifted right by TextPadding.Left; the text
                            ' is not. For example, with Left 4 and a display width of 80, the
                            ' border starts at x 4 and is 75 wide.
                            pevent.Graphics.DrawRectangle(oPen, New Rectangle(DisplayRectangle.X + meTextPadding.Left, DisplayRectangle.Y, DisplayRectangle.Width - meTextPadding.Left - 1, DisplayRectangle.Height - 1))
                        End If
                    End Using
                End Using
            End Using
        Catch exThis As Exception
            ' A painting failure is traced, and the standard Label painting runs instead, still
            ' inside the saved graphics state.
            TraceException(TraceLevel.Error, exThis, "", "")
            MyBase.OnPaint(pevent)
        Finally
            pevent.Graphics.Restore(oGraphicsState)
        End Try
    End Sub
    Public Overrides Property Font As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(value As System.Drawing.Font)
            MyBase.Font = value
        End Set
    End Property
    Private meTextPadding As Padding
    ''' <summary>
    ''' Setting TextPadding does not repaint or resize the label. The new value takes effect at the
    ''' next paint, resize, font change or text change.
    ''' </summary>
    Public Property TextPadding As Padding
        Get
            Return meTextPadding
        End Get
        Set(value As Padding)
            meTextPadding = value
        End Set
    End Property
    ''' <summary>
    ''' UpdateSize may set Size, which raises another resize and calls UpdateSize again. The
    ''' equality check there stops that cycle after one extra pass.
    ''' </summary>
    Protected Overrides Sub OnResize(e As System.EventArgs)
        MyBase.OnResize(e)
        UpdateSize()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        UpdateSize()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        UpdateSize()
    End Sub

    ''' <summary>
    ''' Failures, such as being unable to create a Graphics, are traced, and the size is left as it
    ''' was.
    ''' </summary>
    Private Sub UpdateSize()
        Try
            Using oGraphics = CreateGraphics()
                ' The label is resized only when it has a parent and a font and is docked Left or
                ' Right. Otherwise its size is left as it is.
                If Parent IsNot Nothing AndAlso
                    Font IsNot Nothing AndAlso
                    (Dock = DockStyle.Left Or
                    Dock = DockStyle.Right) Then
                    ' Example: text measured 52 pixels wide, TextPadding 4 on every side, a parent
                    ' 300 high with vertical padding 10. The width is 52 + 8 = 60 and the height
                    ' is 290 + 8 = 298.
                    Dim oSize As New Size(
                        oGraphics.MeasureString(MyBase.Text, MyBase.Font).Width,
                        Parent.Height - Parent.Padding.Vertical)
                    oSize.Width += meTextPadding.Horizontal
                    oSize.Height += meTextPadding.Vertical
                    ' Size is assigned only when it differs. This ends the resize loop and avoids
                    ' needless layout passes.
                    If Not Size.Equals(oSize) Then Size = oSize
                End If
            End Using
        Catch exThis As Exception
            TraceException(TraceLevel.Error, exThis, "", "")
        End Try
    End Sub

End Class
