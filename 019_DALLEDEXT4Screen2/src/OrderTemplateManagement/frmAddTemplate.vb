' Shows a small themed popup where the user picks one of three order template types and reports
' the choice to listeners. Display fills the combo, selects the first entry and opens the popup
' beside the owner. OK raises AddTemplate with the selected type, while Cancel closes without
' raising anything.
Imports DALLEDEX.T4Grid.Util


Namespace OrderTemplateManagement
Public Class frmAddTemplate
    Inherits DALLEDEX.APIPlus.frmThemePopup

    Public Sub New()
        InitializeComponent()
        InitializeScreenText()

    End Sub

    Protected Sub InitializeScreenText()
        bbApply.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
    End Sub

    Public Sub Display(owner As Form, loc As Point)
        Try
            cboBatchType.ApplyThemeToCombo()
            ' Keeping insertion order makes Items(0) the SINGLE entry, which becomes the default
            ' selection.
            cboBatchType.Sorted = False
            cboBatchType.Items.Add(New OrderTemplateComboItem(OrderTemplateType.SINGLE))
            cboBatchType.Items.Add(New OrderTemplateComboItem(OrderTemplateType.BATCH_MULTI_ITEM))
            cboBatchType.Items.Add(New OrderTemplateComboItem(OrderTemplateType.PRODUCT))
            cboBatchType.SelectedItem = cboBatchType.Items(0)
            PopupHelper.ShowPopup(owner, Me, loc)
        Catch ex As Exception
            ' Errors are traced instead of rethrown, so a failure here can leave the popup unshown
            ' without the caller knowing.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private meDialogResult As DialogResult = DialogResult.Cancel


    Private Sub bbCancel_Click(sender As Object, e As EventArgs) Handles bbCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' The event fires only when the selection is an OrderTemplateComboItem, but the popup closes
    ''' in every case.
    ''' </summary>
    Private Sub bbApply_Click(sender As Object, e As EventArgs) Handles bbApply.Click
        Try
            If (cboBatchType.SelectedItem IsNot Nothing) Then
                Dim cItem As OrderTemplateComboItem = TryCast(cboBatchType.SelectedItem, OrderTemplateComboItem)
                If cItem IsNot Nothing Then
                    RaiseEvent AddTemplate(cItem.TemplateType)
                End If
            End If
            Close()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Handlers receive the chosen type; only the OK button raises this.
    ''' </summary>
    Public Event AddTemplate(type As OrderTemplateType)

End Class
End Namespace
