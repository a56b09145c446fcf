' Supplies a grid popup editor whose cell shows a fixed caption, while the list itself is edited
' in a new StringListEditorPopupForm.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace Properties.Editors
Friend Class StringListEditor
	Inherits DALLEDEX.T4Grid.UserEdit.Editors.PopupEditor

	Private mstrDisplay As String = "Click..."

	Friend Sub New(display As String)
		mstrDisplay = display
	End Sub

	Protected Overrides Function OnCreatePopupForm() As System.Windows.Forms.Form
		Return New StringListEditorPopupForm()
	End Function
	''' <summary>
	''' The cell value and the grid's text are ignored, so the cell always shows the caption passed
	''' to the constructor.
	''' </summary>
	Protected Overrides Function OnCustomDisplayText(editorValue As Object, displayText As String) As String
		Return mstrDisplay
	End Function
End Class
End Namespace
