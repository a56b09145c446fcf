''' <summary>
''' A control holding one number box, numMX, that accepts 0 to 99999 and is read or set as an
''' Integer through MaxShow. On load and on Reset the control resizes to the box's right and bottom
''' edges plus a 3-pixel margin, raising SuggestedSizeChanged only when the size changes. A mouse-up
''' on the box is re-raised as this control's own MouseUp.
''' </summary>
Public Class MaxShowBar

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.SuspendLayout()

        With numMX
            .TextAlign = HorizontalAlignment.Right
            .Maximum = 99999
            .Minimum = 0
        End With

        Dim g As Graphics = Me.CreateGraphics()
        ' The text field is sized to the widest allowed value in the box's font; for example, a
        ' measured 34.6 plus 1 rounds to 36 pixels.
        Dim sz As SizeF = g.MeasureString(numMX.Maximum.ToString(), numMX.Font)
        g.Dispose()

        Dim textSize As Integer = CInt(sz.Width + 1)
        numMX.TextFieldWidth = textSize

        ' Add any initialization after the InitializeComponent() call.
        Me.ResumeLayout(False)
    End Sub 'New

    Public Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event SuggestedSizeChanged()

    Public Property MaxShow() As Integer
        Get
            Return Convert.ToInt32(numMX.Value.Value)
        End Get
        Set(ByVal value As Integer)
            numMX.Value = value
        End Set
    End Property

    Private Sub UpdateSize()
        Dim sz As Size = Me.MinSize

        'if UI autosizes/scaled at any time while we're resizing numPickers, 
        'we get an infinite layout loop
        Me.SuspendLayout()
        ' Comparing first means a Reset that changes nothing raises no event.
        If Not Me.Size.Equals(sz) Then
            Me.Size = sz
            RaiseEvent SuggestedSizeChanged()
        End If
        Me.ResumeLayout()
    End Sub

    Public Sub Reset()
        Me.UpdateSize()
    End Sub

    Public ReadOnly Property MinSize() As Size
        Get
            ' The 3-pixel margin is kept past the box's right and bottom edges.
            Return New Size(numMX.Right + 3, numMX.Bottom + 3)
        End Get
    End Property

    Private Sub StopLimitBar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateSize()
    End Sub

    Private Sub numLimit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles numMX.MouseUp
        RaiseEvent MouseUp(sender, e)
    End Sub
End Class
