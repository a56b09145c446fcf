''' <summary>
''' A row of preset quantity buttons (the NumPicker settings' first five quantities) that drives
''' one number picker at a time: the pad hands it to whichever volume box has the focus, and a
''' click puts that quantity in the box.
''' </summary>
Public Class NumPickerBar2
    Inherits FlowLayoutPanel

    Private moNumPicker As NumPicker2

    Public Sub New()
        MyBase.New()
        Me.WrapContents = False
        Me.AutoSize = True
        LoadQuantities()
    End Sub

    ''' <summary>The picker the buttons write into; Nothing leaves the buttons idle.</summary>
    Public Property NumPicker() As NumPicker2
        Get
            Return moNumPicker
        End Get
        Set(ByVal value As NumPicker2)
            moNumPicker = value
        End Set
    End Property

    ''' <summary>Rebuilds the buttons from the current NumPicker settings.</summary>
    Public Sub LoadQuantities()
        Dim laQuantities As Integer() = {1, 2, 3, 4, 5}
        If GlobalCore IsNot Nothing AndAlso GlobalCore.Settings IsNot Nothing Then
            With GlobalCore.Settings.NumPickerSettings
                laQuantities = {.Quantity1, .Quantity2, .Quantity3, .Quantity4, .Quantity5}
            End With
        End If
        Me.Controls.Clear()
        For Each liQuantity As Integer In laQuantities
            Dim loButton As New Button() With {.Text = liQuantity.ToString(), .Tag = liQuantity, .AutoSize = True,
                                               .FlatStyle = FlatStyle.Flat, .Margin = New Padding(1)}
            AddHandler loButton.Click, AddressOf Quantity_Click
            Me.Controls.Add(loButton)
        Next
    End Sub

    Private Sub Quantity_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If moNumPicker Is Nothing Then Exit Sub
        moNumPicker.Value = CInt(DirectCast(sender, Control).Tag)
    End Sub

End Class
