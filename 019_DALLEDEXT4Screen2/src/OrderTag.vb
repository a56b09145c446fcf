' Provides a user control with a combo box for choosing an order tag and a button that opens
' OrderTagEditorPopupForm to edit the tag list. Init themes the combo and fills it, and later
' fills happen through OnCoreSettingsChanged. Both paths go through UpdateTagList, which rebuilds
' the items only when the raw stored tag string has changed. Typing is filtered by ValidateInput
' so the text stays a prefix of some existing tag, and SelectedOrderTag reports the choice, with a
' single space meaning no tag.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Util
Partial Public Class OrderTag
    ''' <summary>
    ''' Raw tag string last loaded into the combo; an empty start value makes the first non-empty
    ''' settings string trigger a fill.
    ''' </summary>
    Private mstrLastTagList As String = ""

    Public Sub New()
        '   THE FOLLOWING LINE IS REQUIRED BY THE DESIGNER
        InitializeComponent()
        '   INITIALIZE SCREEN TEXT
        InitializeScreenText()
        lblOrderTag.Font = New Font(Me.Font.FontFamily, Me.Font.Size)
    End Sub

    Protected Sub InitializeScreenText()
        '   ASSIGN TEXT TO CONTROLS
        lblOrderTag.Text = _
         ResourceManager.GetResourceString(Me.GetType(), _
         "Tag") & ":"
    End Sub

    Public Sub Init()
        Try
            ' The GlobalCore check keeps the control usable in the designer or before core
            ' startup, where no settings exist to read.
            If Not Me.Disposing AndAlso Not GlobalCore Is Nothing Then
                '   DO TAG SETUP
                cboOrderTag.DropDownStyle = ComboBoxStyle.DropDown
                cboOrderTag.Sorted = True
                cboOrderTag.ApplyThemeToCombo()
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                UpdateTagList()
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub UpdateTagList()
        Try
            ' Comparing the raw string keeps the current selection and typed text whenever a
            ' settings change does not touch the tags.
            If Not mstrLastTagList = GlobalCore.Settings.OrderbookSettings.OrderTags Then
                cboOrderTag.Items.Clear()
                Dim olstTags As List(Of String) = GlobalCore.Settings.OrderbookSettings.GetOrderTagList
                cboOrderTag.Items.AddRange(olstTags.ToArray)
                ' A single space is the "no tag" value, matching what SelectedOrderTag returns
                ' when nothing is selected.
                cboOrderTag.SelectedItem = " "
                mstrLastTagList = GlobalCore.Settings.OrderbookSettings.OrderTags
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub SelectOrderTag(ByVal tag As String)
        cboOrderTag.SelectedItem = tag
    End Sub

    ''' <summary>
    ''' Never returns Nothing: an empty selection comes back as a single space, so callers always
    ''' get a string.
    ''' </summary>
    Public ReadOnly Property SelectedOrderTag As String
        Get
            Dim ov As Object = cboOrderTag.SelectedItem
            If ov Is Nothing Then
                Return " "
            Else
                Return ov.ToString
            End If
        End Get
    End Property

    Protected Overrides Sub OnResize(e As System.EventArgs)
        MyBase.OnResize(e)
        UpdateDisplay()
    End Sub

    Private Sub cboAccount_SizeChanged(sender As Object, e As System.EventArgs) Handles cboOrderTag.SizeChanged
        UpdateDisplay()
    End Sub

    Private Sub UpdateDisplay()
        ' The control is kept exactly as tall as the combo, so resizing the control cannot leave a
        ' gap or clip the box.
        If Not Me.Height = cboOrderTag.Height Then
            Me.Height = cboOrderTag.Height
        End If
    End Sub

    Protected Overrides Sub OnThemeChanged(ByVal sendsender As System.Object, _
                                           ByVal e As System.EventArgs)
        MyBase.OnThemeChanged(sendsender, e)
        ' update background color
        If Not Me.Disposing Then
            Try
                cboOrderTag.ApplyThemeToCombo()
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                Invalidate(True)
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' Runs for every setting type, and the cached string in UpdateTagList makes unrelated
        ' changes leave the items alone.
        UpdateTagList()
    End Sub

    Private Sub cboOrderTag_GotFocus(sender As Object, e As EventArgs) Handles cboOrderTag.GotFocus
        If GlobalCore.IsClosing Then Exit Sub

        Try
            ' Selects all text only when it is not already fully selected, first bringing the
            ' owning form forward if another form is active.
            If cboOrderTag.SelectedText <> cboOrderTag.Text Then
                Dim oParent As Form = cboOrderTag.FindForm
                If Not oParent Is Nothing Then
                    If oParent IsNot Form.ActiveForm Then oParent.Activate()
                End If
                cboOrderTag.SelectAll()

            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub cboOrderTag_SizeChanged(sender As Object, e As EventArgs) Handles cboOrderTag.SizeChanged
        If Not cboOrderTag.IsDisposed Then
            ' The drop-down is never narrower than 300 pixels, so long tags stay readable; a
            ' 120-pixel combo gets a 300-pixel list and a 400-pixel one gets 400.
            cboOrderTag.DropDownWidth = Math.Max(300, cboOrderTag.Width)
        End If
    End Sub

    Private Sub cboOrderTag_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cboOrderTag.KeyPress
        If Not cboOrderTag.IsDisposed Then
            ValidateInput(e)
        End If
    End Sub

    Private Sub cboOrderTag_MouseUp(sender As Object, e As MouseEventArgs) Handles cboOrderTag.MouseUp
        Try
            cboOrderTag.SelectAll()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Private Sub ValidateInput(ByVal e As KeyPressEventArgs)
        Try
            ' Enter passes through untouched; every other key is marked handled below, so the
            ' keystroke itself never edits the text.
            If Not e.KeyChar = ControlChars.Cr Then
                Dim strNew As String = ""
                If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Back) Then
                    ' Backspace with the caret at position 0 or 1 resets the text to the first
                    ' item of the sorted list, or clears it when the list is empty.
                    If Not cboOrderTag.SelectionStart > 1 Then
                        If cboOrderTag.Items.Count > 0 Then
                            cboOrderTag.Text = cboOrderTag.Items(0).ToString
                            cboOrderTag.SelectAll()
                            e.Handled = True
                            Exit Sub
                        Else
                            cboOrderTag.Text = ""
                            e.Handled = True
                            Exit Sub
                        End If
                    Else
                        If cboOrderTag.SelectionLength = 0 Then
                            ' With no selection, Backspace drops the last character, e.g. "ABC"
                            ' becomes "AB".
                            strNew = cboOrderTag.Text.Substring(0, cboOrderTag.Text.Length - 1)
                        Else
                            strNew = cboOrderTag.Text.Substring(0, Math.Max(cboOrderTag.SelectionStart - 1, 0))
                        End If
                    End If
                Else
                    ' strNew is the text the key would produce: typed text is appended, or
                    ' replaces the selection from its start, e.g. "AB" plus "C" gives "ABC".
                    If cboOrderTag.SelectionLength = 0 Then
                        strNew = cboOrderTag.Text & e.KeyChar
                    Else
                        strNew = cboOrderTag.Text.Substring(0, cboOrderTag.SelectionStart) & e.KeyChar
                    End If
                End If

                Dim intFind As Integer = -1
                intFind = cboOrderTag.FindString(strNew)

                ' Only a candidate that begins some item is applied, with the list dropped open
                ' and the caret moved to the end; any other key is swallowed.
                If intFind > -1 Then
                    cboOrderTag.DroppedDown = True
                    cboOrderTag.Text = strNew
                    cboOrderTag.SelectionStart = cboOrderTag.Text.Length
                    e.Handled = True
                Else
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbEdit_Click(sender As Object, e As System.EventArgs) Handles bbEdit.Click
        Dim oForm As New OrderTagEditorPopupForm()
        ' Places the popup relative to the button's top-left corner in screen coordinates.
        Dim oPoint As Point = APIPlus.Util.GetPopupDesktopLocation(PointToScreen(New Point(bbEdit.Bounds.X, bbEdit.Bounds.Y)), bbEdit.Size, oForm)
        PopupHelper.ShowPopup(Me.FindForm(), oForm, oPoint)
    End Sub
End Class
