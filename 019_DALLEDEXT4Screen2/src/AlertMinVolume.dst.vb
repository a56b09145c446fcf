' Wraps the numeric field numMV in a user control that holds a whole-number value from 0 to 99999
' and sizes itself around that field. The constructor fixes the range and widens the text area to
' fit the largest value. On load, and whenever Reset is called, UpdateSize snaps the control to
' MinSize and raises SuggestedSizeChanged so a host can re-lay-out. Mouse-ups on the field are
' re-raised as this control's own MouseUp.
Imports System.ComponentModel


Public Class AlertMinVolumeBar
    Inherits System.Windows.Forms.UserControl

    Public Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event SuggestedSizeChanged()

#Region " Windows Form Designer generated code "
    Public Sub New()
        InitializeComponent()

        Me.SuspendLayout()
        With numMV
            .TextAlign = HorizontalAlignment.Right
            .Maximum = 99999
            .Minimum = 0
        End With
        Dim loGraphic1 As Graphics = CreateGraphics()
        ' Measures the text of Maximum, 99999, in the field's font, so the largest allowed value
        ' fits without clipping.
        Dim loSize As New System.Drawing.SizeF(loGraphic1.MeasureString(numMV.Maximum.ToString, numMV.Font))
        loGraphic1.Dispose()
        Dim liTextFieldWidth As Integer = loSize.Width + 1 'don't think the textbox ever grows with the text so adding an extra pixel for padding
        numMV.TextFieldWidth = liTextFieldWidth

        Me.ResumeLayout(False)
    End Sub

#End Region

    Public Property Value() As Integer
        Get
            Return numMV.Value
        End Get
        Set(ByVal value As Integer)
            numMV.Value = value
        End Set
    End Property


    Private Sub UpdateSize()
        Dim loMinSize As Size = MinSize
        Me.SuspendLayout()
        ' The event fires only on an actual size change, so repeated Reset calls raise nothing.
        If Not Me.Size.Equals(loMinSize) Then
            Me.Size = loMinSize
            RaiseEvent SuggestedSizeChanged()
        End If
        Me.ResumeLayout()
    End Sub

    Public Sub Reset()
        UpdateSize()
    End Sub

    Public ReadOnly Property MinSize() As Size
        Get
            Return New Size(numMV.Right + 3, numMV.Bottom + 3)
        End Get
    End Property

    Private Sub StopLimitBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateSize()
    End Sub

    Private Sub numLimit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles numMV.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub
End Class
