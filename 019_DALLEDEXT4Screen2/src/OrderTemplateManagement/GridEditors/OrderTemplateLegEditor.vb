' Grid popup editor for order template legs: it opens a popup form set up by the caller's
' initializer and shows each leg's text in the cell, or a localized prompt when that text is
' empty.
Imports DALLEDEX.T4Grid.UserEdit.Editors
Namespace OrderTemplateManagement.GridEditors
Friend Class OrderTemplateLegEditor
    Inherits PopupEditor
    Private moInitializeAction As System.Action(Of OrderTemplateLegEditorPopupForm)
    Friend Sub New(ByVal initializeaction As System.Action(Of OrderTemplateLegEditorPopupForm))
        moInitializeAction = initializeaction
    End Sub
    Protected Overrides Function OnCreatePopupForm() As System.Windows.Forms.Form
        ' The initializer given to the constructor is passed to every new popup.
        Return New OrderTemplateLegEditorPopupForm(moInitializeAction)
    End Function
    Protected Overrides Function OnCustomDisplayText(ByVal editorValue As Object, ByVal displayText As String) As String
        ' Stays empty if the value is not a leg or formatting throws.
        Dim result As String = ""
        Try
            Dim leg As APIPlus.OrderTemplates.OrderTemplateLeg = TryCast(editorValue, APIPlus.OrderTemplates.OrderTemplateLeg)
            If (leg IsNot Nothing) Then
                result = leg.ToString
                If String.IsNullOrEmpty(result) Then result = ResourceManager.GetResourceString(Me.GetType, "Click to edit...")
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return result
    End Function
End Class
End Namespace
