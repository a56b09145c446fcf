Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.Scripting
Imports DALLEDEX.T4Chart.Studies.Definitions
Imports DALLEDEX.T4Controls.Chart.Scripting

Namespace ChartControls

    ''' <summary>
    ''' The script editor of a custom study: its name, whether it overlays the bars or takes a
    ''' panel of its own, and its script. OK checks the script (ScriptEvaluate): its errors are
    ''' listed and the first one selected; a script without errors is kept in the ScriptRegistry
    ''' (the shared settings save it) and its study is added to the chart. A saved script has one
    ''' editor at a time (ScriptEditorWindowManager).
    ''' </summary>
    Public Class ScriptEditor
        Inherits Form

        ''' <summary>
        ''' The chart the study is added to when OK succeeds.
        ''' </summary>
        Private ReadOnly moChart As TradeChart
        ''' <summary>
        ''' The script the editor was opened with; it never changes. It is the key of the
        ''' window-manager registration, so OnFormClosed deregisters under the same key after
        ''' moScript is replaced.
        ''' </summary>
        Private ReadOnly moSaved As ScriptedStudyDefinition
        ''' <summary>
        ''' Nothing for a new study until OK creates it. After CreateScript or UpdateScript it holds
        ''' the registry's returned definition.
        ''' </summary>
        Private moScript As ScriptedStudyDefinition
        Private ReadOnly txtName As New TextBox With {.Name = "txtName", .Dock = DockStyle.Fill}
        Private ReadOnly chkOverlay As New CheckBox With {.Name = "chkOverlay", .Dock = DockStyle.Right, .AutoSize = True}
        Private ReadOnly txtScript As New TextBox With {.Name = "txtScript", .Dock = DockStyle.Fill, .Multiline = True, .AcceptsReturn = True, .AcceptsTab = True, .WordWrap = False, .ScrollBars = ScrollBars.Both, .Font = New Font(FontFamily.GenericMonospace, 9)}
        Private ReadOnly lstErrors As New ListBox With {.Name = "lstErrors", .Dock = DockStyle.Bottom, .Height = 60}
        Private WithEvents btnOK As New Button With {.Name = "btnOK", .Dock = DockStyle.Right}
        Private WithEvents btnCancel As New Button With {.Dock = DockStyle.Right}

        Public Sub New(ByVal poChart As TradeChart, ByVal poScript As ScriptedStudyDefinition)
            moChart = poChart
            moSaved = poScript
            moScript = poScript
            Text = GetResourceString(GetType(ScriptEditor), "Custom Study")
            Size = New Size(560, 420)
            chkOverlay.Text = GetResourceString(GetType(ScriptEditor), "Overlay")
            btnOK.Text = GetResourceString(GetType(ScriptEditor), "OK")
            btnCancel.Text = GetResourceString(GetType(ScriptEditor), "Cancel")
            Dim pnlName As New Panel With {.Dock = DockStyle.Top, .Height = txtName.PreferredHeight}
            pnlName.Controls.AddRange(New Control() {txtName, chkOverlay, New Label With {.Text = GetResourceString(GetType(ScriptEditor), "Name"), .Dock = DockStyle.Left, .AutoSize = True}})
            Dim pnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = btnOK.Height}
            pnlButtons.Controls.AddRange(New Control() {btnOK, btnCancel})
            Controls.AddRange(New Control() {txtScript, lstErrors, pnlName, pnlButtons})
            AcceptButton = btnOK
            CancelButton = btnCancel
            ' Only a saved script is registered. Editors for new studies are not, so several can
            ' be open at once.
            If poScript IsNot Nothing Then
                txtName.Text = poScript.StudyName
                txtScript.Text = poScript.Script
                chkOverlay.Checked = poScript.StudyType = StudyType.Overlay
                ' (a saved script keeps its study type)
                chkOverlay.Enabled = False
                ScriptEditorWindowManager.Instance.RegisterEditorWindow(poScript, Me)
            End If
        End Sub

        Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            lstErrors.Items.Clear()
            ' The text is checked before anything is stored. Any error ends OK without saving,
            ' adding the study or closing.
            Dim loErrors As IList(Of ScriptError) = ScriptEvaluate.EvaluateScript(txtScript.Text)
            If loErrors.Count > 0 Then
                For Each loError As ScriptError In loErrors
                    ' StartCharacter counts from 0, so the list shows it plus 1: an error at
                    ' StartCharacter 0 reads "Character 1".
                    lstErrors.Items.Add(String.Format("{0} {1}: {2}", GetResourceString(GetType(ScriptEditor), "Character"), loError.StartCharacter + 1, loError.ErrorMessage))
                Next
                txtScript.Focus()
                ' The start is capped at the text length, and at least one character is selected
                ' even for a zero-length error.
                txtScript.Select(Math.Min(loErrors(0).StartCharacter, txtScript.TextLength), Math.Max(1, loErrors(0).Length))
                Exit Sub
            End If

            ' An empty or blank name falls back to the window title, the "Custom Study" resource
            ' string.
            Dim lsName As String = If(txtName.Text.Trim() = "", Text, txtName.Text.Trim())
            If moScript Is Nothing Then
                Dim leType As StudyType = If(chkOverlay.Checked, StudyType.Overlay, StudyType.Indicator)
                ' A new script takes its type and category from the Overlay box: Overlay and
                ' StudyCategory.Overlay when checked, otherwise Indicator and Other. The name is
                ' passed twice, with an empty description.
                moScript = ScriptRegistry.Instance.CreateScript(leType, lsName, lsName, "", txtScript.Text, If(chkOverlay.Checked, StudyCategory.Overlay, StudyCategory.Other))
            ElseIf moScript.Script <> txtScript.Text OrElse moScript.StudyName <> lsName Then
                ' A saved script is updated only when its text or name changed, keeping its
                ' description and category.
                moScript = ScriptRegistry.Instance.UpdateScript(moScript, lsName, lsName, moScript.StudyDescription, txtScript.Text, moScript.StudyCategory)
            End If
            ' The study is added to the chart whether the script was created, updated or left as
            ' it was.
            moChart.AddStudy(moScript)
            Close()
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' Deregisters only while the manager still maps the saved script to this form. Closing
            ' this editor therefore cannot remove another editor's registration.
            If moSaved IsNot Nothing AndAlso ScriptEditorWindowManager.Instance.GetEditorWindow(moSaved) Is Me Then
                ScriptEditorWindowManager.Instance.DeRegisterEditorWindow(moSaved)
            End If
            MyBase.OnFormClosed(e)
        End Sub

    End Class

End Namespace
