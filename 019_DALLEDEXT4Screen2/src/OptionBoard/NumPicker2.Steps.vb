' The keyboard steps of the option boards' volume and price pickers ("+"/"-" and Page Up/Page Down
' on the ticket): one increment, or ten a page, as the pickers' arrows and PriceUpDown step.
Partial Public Class NumPicker2

    Public Sub UpButton()
        StepValue(1)
    End Sub

    Public Sub DownButton()
        StepValue(-1)
    End Sub

    Public Sub PageUpButton()
        StepValue(10)
    End Sub

    Public Sub PageDownButton()
        StepValue(-10)
    End Sub

    ''' <summary>
    ''' Moves the value by that many increments within the minimum and maximum, selects the text so
    ''' the next keystroke replaces it, and raises TickUp or TickDown as the arrows do.
    ''' </summary>
    Private Sub StepValue(ByVal piSteps As Integer)
        Dim ldValue As Decimal = 0D
        Decimal.TryParse(Me.Text, ldValue)
        ldValue += piSteps * Me.Increment
        Me.Value = Math.Max(mdMinimum, Math.Min(mdMaximum, ldValue))
        Me.SelectAll()
        If piSteps > 0 Then
            RaiseEvent TickUp()
        Else
            RaiseEvent TickDown()
        End If
    End Sub

End Class
