' Edits a semicolon-separated list as one entry per line in a topmost themed popup. SetValue keeps
' the incoming string and turns its semicolons into line breaks. GetValue reverses this when the
' grid asks for the result, dropping blank and repeated entries. Cancel sets a flag so GetValue
' returns the kept original instead of the edited text, while Accept just closes. Key filtering
' stops the separator and XML markup characters from being typed.
Imports System.Drawing
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace Properties.Editors
Partial Friend Class StringListEditorPopupForm
    Inherits frmThemePopup
    Implements IPopupEditorForm

    ''' <summary>
    ''' Only Cancel sets this and only GetValue reads it, so closing the popup any other way counts
    ''' as accepting.
    ''' </summary>
    Private mblnCanceled As Boolean = False

    Private mstrOrigValue As String = ""
    Public Event ValueUpdated As EventHandler Implements T4Grid.UserEdit.Editors.IPopupEditorForm.ValueUpdated

    Public Sub New()
        InitializeComponent()

        TopMost = True

        If GlobalCore IsNot Nothing Then
            txtValues.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
            txtValues.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        End If

    End Sub

    Private Sub bbAccept_Click(sender As System.Object, e As System.EventArgs) Handles bbAccept.Click
        Try
            Close()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbCancel_Click(sender As System.Object, e As System.EventArgs) Handles bbCancel.Click
        mblnCanceled = True
        Close()
    End Sub

    Public Function ContainsExPoint(pt As Point) As Boolean Implements DALLEDEX.T4Grid.UserEdit.Editors.IPopupEditorForm.ContainsExPoint
    End Function

    Public Function GetValue() As Object Implements DALLEDEX.T4Grid.UserEdit.Editors.IPopupEditorForm.GetValue
        Dim strRetVal As String

        If mblnCanceled Then
            strRetVal = mstrOrigValue
        Else

            strRetVal = ""
            If Not String.IsNullOrWhiteSpace(txtValues.Text) Then

                ' Every line-break form becomes the separator, so one line maps to one list item.
                strRetVal = GetSafeXMLAttributeValue(txtValues.Text.Replace(vbCrLf, ";").Replace(vbLf, ";").Replace(vbCr, ";"))

                Dim strVals = Split(strRetVal, ";")

                Dim dicVals As New HashSet(Of String)

                If strVals.Length > 0 Then

                    For Each s In strVals
                        ' Blank pieces, such as the one after a trailing line break, and repeats
                        ' are dropped; e.g. lines a, b, a with a final break give a;b;a; and then
                        ' a;b.
                        If Not dicVals.Contains(s) AndAlso Not String.IsNullOrWhiteSpace(s) Then dicVals.Add(s)
                    Next

                    Dim arrStrs As String()
                    ReDim arrStrs(dicVals.Count - 1)
                    dicVals.CopyTo(arrStrs, 0)

                    strRetVal = Join(arrStrs, ";")

                End If

            End If

        End If

        Return strRetVal
    End Function

    Public ReadOnly Property PopupResult As PopupResult Implements IPopupEditorForm.PopupResult

    Public Sub SetValue(val As Object) Implements T4Grid.UserEdit.Editors.IPopupEditorForm.SetValue
        ' Input that is not a String leaves this Nothing, and a cancelled edit then returns
        ' Nothing.
        mstrOrigValue = TryCast(val, String)
        Dim strVal As String = mstrOrigValue

        ' Null or whitespace input leaves the text box as the designer set it.
        If Not String.IsNullOrWhiteSpace(strVal) Then
            strVal = GetSafeXMLAttributeValue(strVal)

            strVal = strVal.Replace(";", vbCrLf)
            ' The trailing break puts the caret, moved to the end below, on a fresh empty line
            ' ready for the next entry.
            If Not strVal.EndsWith(vbCrLf) Then strVal &= vbCrLf

            txtValues.Text = strVal
            txtValues.SelectionStart = txtValues.Text.Length
            txtValues.SelectionLength = 0
        End If
    End Sub

    Private Sub txtValues_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtValues.KeyPress
        ' Blocks both quote marks, the angle brackets, the ampersand and the semicolon separator;
        ' Enter is not blocked, so it still starts a new entry.
        Dim strBadChars As String = ChrW(39) & "<>&;" & ChrW(34)
        For Each ch In strBadChars
            If e.KeyChar.Equals(ch) Then
                e.Handled = True
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
