''' <summary>
''' The number picker as a grid cell editor (the quote board's Volume column): the grid shows the
''' picker over the cell, hands it the cell's value and takes the typed number back.
''' </summary>
Partial Public Class NumPicker2
    Implements T4Grid.UserEdit.IGridEditor

    Private ReadOnly Property EditorControl As Control Implements T4Grid.UserEdit.IGridEditor.Control
        Get
            Return Me
        End Get
    End Property

    Private Function GetEditorValue() As Object Implements T4Grid.UserEdit.IGridEditor.GetEditorValue
        ' With a market the picker edits a price (the alert forms' target price).
        If moMarket IsNot Nothing Then Return ValueAsPrice
        Return Value
    End Function

    Private Sub SetEditorValue(ByVal val As Object) Implements T4Grid.UserEdit.IGridEditor.SetEditorValue
        If TypeOf val Is Price Then
            ValueAsPrice = CType(val, Price)
        ElseIf val Is Nothing OrElse TypeOf val Is DBNull OrElse Not IsNumeric(val) Then
            Value = Nothing
        Else
            Value = CDec(val)
        End If
    End Sub
End Class
