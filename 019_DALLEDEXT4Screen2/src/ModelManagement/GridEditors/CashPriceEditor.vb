' Popup grid editor for cash price cells: it shows right-aligned text, opens a form set up by a
' caller-supplied action, and gets its cell text from a caller-supplied formatter.
Imports System.Windows.Forms
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace ModelManagement.GridEditors
Friend Class CashPriceEditor
    Inherits PopupEditor

    Dim moInitializeAction As Action(Of CashPriceEditorPopupForm)
    Dim moCustomDisplayText As Func(Of Object, String)

    Friend Sub New(ByVal initializeaction As Action(Of CashPriceEditorPopupForm), ByVal customdisplaytext As Func(Of Object, String))
        moInitializeAction = initializeaction
        moCustomDisplayText = customdisplaytext
        TextAlignment = DALLEDEX.T4Grid.TextAlignment.MiddleRight
    End Sub

    Protected Overrides Function OnCreatePopupForm() As System.Windows.Forms.Form
        ' Each opening builds a new popup form and hands it the stored action.
        Return New CashPriceEditorPopupForm(moInitializeAction)
    End Function

    Protected Overrides Function OnCustomDisplayText(editorValue As Object, displayText As String) As String
        Dim sRetVal As String = ""
        ' If the formatter throws, the error is traced and the cell shows empty text instead of
        ' the supplied displayText.
        Try
            sRetVal = moCustomDisplayText.Invoke(editorValue)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return sRetVal
    End Function
End Class
End Namespace
