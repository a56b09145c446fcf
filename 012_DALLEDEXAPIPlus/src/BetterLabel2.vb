' Paints a flat label itself instead of using the standard Label drawing. OnPaint takes its colors
' from the global Theme, or from the label's own colors with contrast adjustment when
' OverrideGlobalFlatStyle is set. It then raises CustomControlStyle so subscribers can change the
' colors and border width before anything is drawn. GetPreferredSize reports only the measured
' size of the text.
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports DALLEDEX.BaseMath

Public Class BetterLabel2
    Inherits Label
    ''' <summary>
    ''' Handlers get the resolved colors and border width and may overwrite them; whatever they
    ''' leave in the arguments is what gets painted.
    ''' </summary>
    Public Delegate Sub CustomControlStyleEventHandler(sender As System.Object, e As CustomControlStyleEventArgs)
    Public Event CustomControlStyle As CustomControlStyleEventHandler
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Forces a borderless, flat Label whatever the designer set; any border is drawn by OnPaint
    ''' when ShowBorder is on.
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
            ' Setting the color from a non-UI thread throws instead of marshalling to the UI
            ' thread.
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
        ' The state is restored in Finally, so no change made here carries over into later drawing
        ' on the same Graphics.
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
            ' With the override on, the fore color is adjusted for contrast against the
            ' background. The border is adjusted when ShowBorder is on, or with the override when
            ' the parent's background equals the label's.
            If OverrideGlobalFlatStyle Then
                oForeColor = Draw.GetContrastForeColor(oForeColor, oBackColor, Enabled)
            End If
            If ShowBorder OrElse (OverrideGlobalFlatStyle AndAlso Parent.BackColor.Equals(BackColor)) Then
                oBorderColor = Draw.GetContrastForeColor(oBorderColor, oBackColor, Enabled)
            End If
            Dim renderEventArgs = New CustomControlStyleEventArgs() With {
                .BackColor = oBackColor,
                .ForeColor = oForeColor,
                .BorderColor = oBorderColor,
                .BorderWidth = oBorderWidth
                }
            ' With no subscribers, the arguments come back unchanged, so the values read back
            ' below are the ones resolved above.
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

                                ' Only MiddleCenter and MiddleLeft are honoured. Any other
                                ' TextAlign value, such as TopRight, is drawn at the top-left.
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
                                pevent.Graphics.DrawString(Text, Font, oFont, DisplayRectangle, oFormat)
                            End Using
                        End If
                        If ShowBorder Then
                            ' One pixel is taken off the width and height so a one-pixel pen stays
                            ' inside the display area.
                            pevent.Graphics.DrawRectangle(oPen, New Rectangle(DisplayRectangle.X, DisplayRectangle.Y, DisplayRectangle.Width - 1, DisplayRectangle.Height - 1))
                        End If
                    End Using
                End Using
            End Using
        Catch exThis As Exception
            ' A failure anywhere in the custom painting is traced, and the standard Label painting
            ' runs instead, still inside the saved graphics state.
            TraceException(TraceLevel.Error, exThis, "", "")
            MyBase.OnPaint(pevent)
        Finally
            pevent.Graphics.Restore(oGraphicsState)
        End Try
    End Sub

    ''' <summary>
    ''' proposedSize is ignored. The result is the text measured in the current Font and converted
    ''' to whole pixels, or Size.Empty if measuring throws.
    ''' </summary>
    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim oReturnVal As Size = Size.Empty
        Try
            Using oGraphics = CreateGraphics()
                Dim oSize As SizeF = oGraphics.MeasureString(Text, Font)
                oReturnVal = New Size(oSize.Width, oSize.Height)
            End Using
        Catch exThis As Exception
            TraceException(TraceLevel.Error, exThis, "", "")
        End Try
        Return oReturnVal
    End Function

End Class
