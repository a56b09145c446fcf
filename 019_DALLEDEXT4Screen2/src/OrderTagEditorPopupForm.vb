' Shows the stored semicolon-separated order tags one per line in an editable text box and writes
' the edited list back to the core settings. The constructor converts the separators to line
' breaks; on Accept, line breaks become separators again, blank and duplicate entries are dropped,
' and an Orderbook_Global settings change is raised. OrderTag handles core settings changes in
' OnCoreSettingsChanged by rebuilding its combo when the stored string differs. The key filter
' keeps the separator and markup characters out of typed tags.
Partial Friend Class OrderTagEditorPopupForm

    Sub New()
        Try
            '   THIS CALL IS REQUIRED BY THE DESIGNER
            InitializeComponent()

            Me.TopMost = True

            If Not GlobalCore Is Nothing Then
                txtValues.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
                txtValues.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
            End If

            ' mstrOrigValue is already set here, because a field initializer runs before the
            ' constructor body.
            Dim strVals As String = mstrOrigValue
            If Not String.IsNullOrWhiteSpace(strVals) Then
                strVals = GetSafeXMLAttributeValue(strVals)
                ' Example: "a;b" is shown as "a" and "b" on two lines; the trailing line break and
                ' the caret at the end let the user start a new tag straight away.
                strVals = strVals.Replace(";", vbNewLine)
                If Not strVals.EndsWith(vbNewLine) Then
                    strVals &= vbNewLine
                End If
                txtValues.Text = strVals
                txtValues.SelectionStart = txtValues.Text.Length
                txtValues.SelectionLength = 0
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private mblnCanceled As Boolean = False
    Private mstrOrigValue As String = GlobalCore.Settings.OrderbookSettings.OrderTags

    Private Sub bbAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbAccept.Click
        Try
            Dim strNewVal As String = ""
            ' Empty or whitespace-only text stores an empty tag list.
            If Not String.IsNullOrWhiteSpace(txtValues.Text) Then
                strNewVal = GetSafeXMLAttributeValue(txtValues.Text)
                ' Tags are shown one per line, so line breaks become the stored separator
                strNewVal = strNewVal.Replace(vbCr, ";").Replace(vbLf, ";")

                ' Split it on ";"
                Dim strList() As String = Split(strNewVal, ";")
                ' Strip out dupes and blanks
                Dim olst As New HashSet(Of String)
                If 0 < strList.Length Then
                    For Each s As String In strList
                        ' Duplicates are matched case-sensitively, so "A" and "a" are both kept.
                        If Not olst.Contains(s) AndAlso Not String.IsNullOrWhiteSpace(s) Then
                            olst.Add(s)
                        End If
                    Next
                    Dim arrUnique(olst.Count - 1) As String
                    olst.CopyTo(arrUnique, 0)
                    ' Join into a string again
                    strNewVal = Join(arrUnique, ";")
                End If
            End If

            'copy back to core
            GlobalCore.Settings.OrderbookSettings.OrderTags = strNewVal
            ' Raising the change after the write means handlers read the new value.
            GlobalCore.Settings.RaiseSettingsChanged(Settings.DefaultSettings.SettingType.Orderbook_Global)

            Me.Close()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        ' Cancel closes without writing anything to the settings.
        mblnCanceled = True
        Me.Close()
    End Sub

    Private Sub txtValues_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtValues.KeyPress
        ' The semicolon is blocked because it is the stored separator, and the apostrophe, quote,
        ' angle brackets and ampersand are blocked as markup characters; Enter stays allowed
        ' because each line is one tag.
        Dim strDisallowedChars As String = "'<>&;"""
        For Each ch As Char In strDisallowedChars
            If e.KeyChar.Equals(ch) Then
                e.Handled = True
                Exit Sub
            End If
        Next
    End Sub
End Class
