' Shows one modal dialog in two modes for choosing where user settings go. DisplaySave lets the
' user pick a primary, secondary or named local-file target and edit the names; DisplayLoad lists
' existing local files and closes as soon as a choice is clicked. Both methods hook the radio
' buttons to RadioCheckedChanged before showing the form, and FormClosed unhooks them, so each
' show runs with one set of handlers. mblnLoadMode is the shared switch that decides how clicks
' behave and whether the name properties read labels or text boxes, which callers query on the
' same instance after the dialog returns.
Imports DALLEDEX.APIPlus
Imports T4.Definitions

Public Class frmUserSettings
    ''' <summary>
    ''' Set only by DisplayLoad and never cleared, so an instance once used for loading keeps
    ''' load-mode behaviour in every handler and property.
    ''' </summary>
    Private mblnLoadMode As Boolean = False
    ''' <summary>
    ''' Set only by the OK button; DisplaySave reports a target only when this is True, so closing
    ''' by Cancel or the window frame yields Undefined.
    ''' </summary>
    Private mblnAccepted As Boolean = False

	Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		'Add any initialization after the InitializeComponent() call.
        Call InitializeScreenText()
	End Sub

    ''' <summary>
    ''' Shared CheckedChanged handler for all four radio buttons, attached only while a Display
    ''' method is showing the form.
    ''' </summary>
    Private Sub RadioCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' In load mode any radio click ends the dialog at once, and DisplayLoad then reads
        ' whichever radio is checked as the result.
        If mblnLoadMode = True Then Me.Close() : Exit Sub

        ' In save mode OK stays disabled only while the local-file save option is the sender and
        ' no file name has been typed; any other sender enables it.
        If sender Is brbLocalFileSave AndAlso Trim(txtLocalFile.Text) = "" Then
            bbOK.Enabled = False
        Else
            bbOK.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Returns Undefined unless OK was pressed. Otherwise it returns the checked target, and the
    ''' edited names can then be read through PrimaryName, SecondaryName and LocalFileName.
    ''' </summary>
    Public Function DisplaySave(ByVal poOwner As Form, ByVal pstrPrimaryName As String, ByVal pstrSecondaryName As String, ByVal pstrLocalName As String) As UserSettingsType

        Dim enumUserSettingsMode As UserSettingsType

        Try


            enumUserSettingsMode = UserSettingsType.Undefined
            mblnAccepted = False

            TopMost = True

            Text = ResourceManager.GetResourceString(Me.GetType, "Save User Settings", ResourceStringFormatType.UPPER_CASE)

            Dim strPrimaryName As String = Trim$(pstrPrimaryName)
            Dim strSecondaryName As String = Trim$(pstrSecondaryName)
            Dim strLocalName As String = Trim$(pstrLocalName)

            ' Blank or all-space names fall back to fixed defaults, so the text boxes never start
            ' empty.
            If strPrimaryName = "" Then strPrimaryName = "Primary"
            If strSecondaryName = "" Then strSecondaryName = "Secondary"

            txtPrimary.Text = strPrimaryName
            txtSecondary.Text = strSecondaryName
            ' Setting this text fires TextChanged, which disables OK when the local save choice is
            ' checked and the name is blank. The enable below must stay after this line.
            txtLocalFile.Text = strLocalName

            ' Default the OK button - otherwise, this button is disabled
            ' on first entry, and only enabled when the radio button is
            ' clicked
            bbOK.Enabled = True

            ' The initial choice mirrors the current global mode; any value other than Secondary
            ' or LocalFile, including Undefined, selects Primary.
            Select Case GlobalCore.UserSettingsMode
                Case UserSettingsType.Secondary
                    brbSecondary.Checked = True
                Case UserSettingsType.LocalFile
                    brbLocalFileSave.Checked = True
                    txtLocalFile.SelectAll()
                Case Else
                    brbPrimary.Checked = True
            End Select

            ' Handlers are attached after the default radio is set, so that preselection does not
            ' run RadioCheckedChanged.
            AddHandler brbPrimary.CheckedChanged, AddressOf RadioCheckedChanged
            AddHandler brbSecondary.CheckedChanged, AddressOf RadioCheckedChanged
            AddHandler brbLocalFileLoad.CheckedChanged, AddressOf RadioCheckedChanged
            AddHandler brbLocalFileSave.CheckedChanged, AddressOf RadioCheckedChanged

            brbLocalFileSave.Visible = True
            txtLocalFile.Visible = True

            pnlBottom.Visible = True

            ' Height runs to the bottom of the file-name box plus the button panel and a 16-pixel
            ' margin, so every save-mode row fits.
            ClientSize = New Size(ClientSize.Width, txtLocalFile.Bottom + pnlBottom.Height + 16)

            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            cboLocalFiles.ApplyThemeToCombo()

            If poOwner Is Nothing Then
                ShowDialog()
            Else
                ShowDialog(poOwner)
            End If

            ' Get the results and return to the calling function
            If mblnAccepted = True Then
                ' The first checked radio wins; if none of the three is checked, the result stays
                ' Undefined even after OK.
                Select Case True
                    Case brbPrimary.Checked
                        enumUserSettingsMode = UserSettingsType.Primary
                    Case brbSecondary.Checked
                        enumUserSettingsMode = UserSettingsType.Secondary
                    Case brbLocalFileSave.Checked
                        enumUserSettingsMode = UserSettingsType.LocalFile
                End Select
            End If

        Catch excError As Exception

            ' Errors are logged rather than rethrown, so the caller receives whatever result had
            ' been set, Undefined if the failure came before the dialog closed.
            TraceException(TraceLevel.Error, excError, "", "")

        End Try

        Return enumUserSettingsMode

    End Function

    ''' <summary>
    ''' Unlike DisplaySave, the result does not depend on OK. Whichever radio is checked when the
    ''' dialog closes is returned, and Undefined if none is.
    ''' </summary>
    Public Function DisplayLoad(ByVal poOwner As Form, ByVal pstrText As String, ByVal pstrLastLocalName As String, ByVal ParamArray pstrLocalNames() As String) As UserSettingsType
        'NOTE: Pass an empty array if you want to load settings but there are no
        '      local files to choose from.

        Dim enumReturnType As UserSettingsType = UserSettingsType.Undefined

        Try

            Dim blnDefault As Boolean = False

            ' Turn on load mode - this will disable the standard mouse
            ' click options
            mblnLoadMode = True

            TopMost = True

            Text = pstrText

            ' Set the controls for loading
            lblPrimary.Text = GlobalCore.PrimaryName
            lblSecondary.Text = GlobalCore.SecondaryName

            ' Name boxes are hidden and removed from tab order because load mode shows the global
            ' names as read-only labels.
            txtPrimary.TabStop = False
            txtSecondary.TabStop = False

            lblPrimary.Visible = True
            lblSecondary.Visible = True

            txtPrimary.Visible = False
            txtSecondary.Visible = False

            AddHandler brbPrimary.CheckedChanged, AddressOf RadioCheckedChanged
            AddHandler brbSecondary.CheckedChanged, AddressOf RadioCheckedChanged
            AddHandler brbLocalFileLoad.CheckedChanged, AddressOf RadioCheckedChanged
            AddHandler brbLocalFileSave.CheckedChanged, AddressOf RadioCheckedChanged

            ' Load the files we have to work with - this can possibly be empty
            If Not pstrLocalNames Is Nothing AndAlso pstrLocalNames.Length > 0 Then
                ' Entries that are Nothing are skipped; the last-used name counts as the default
                ' only if it exactly matches one of the entries added.
                For Each strLocal As String In pstrLocalNames
                    If Not strLocal Is Nothing Then
                        cboLocalFiles.Items.Add(strLocal)
                        If strLocal = pstrLastLocalName Then blnDefault = True
                    End If
                Next
                ' With names "a", "b" and last name "b", "b" is selected; with last name "c", the
                ' first entry "a" is selected.
                If blnDefault = True Then
                    cboLocalFiles.SelectedItem = pstrLastLocalName
                Else
                    cboLocalFiles.SelectedIndex = 0
                End If
                ' With files the form ends 16 pixels below the file list; without them it ends
                ' below the secondary label, hiding the local-file row.
                ClientSize = New Size(ClientSize.Width, cboLocalFiles.Bottom + 16)

                brbLocalFileLoad.Visible = True
                cboLocalFiles.Visible = True
            Else
                ClientSize = New Size(ClientSize.Width, lblSecondary.Bottom + 16)
            End If

            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            cboLocalFiles.ApplyThemeToCombo()

            If poOwner Is Nothing Then
                ShowDialog()
            Else
                ShowDialog(poOwner)
            End If

            ' No OK check here, because in load mode a radio click itself closes the form.
            Select Case True
                Case brbPrimary.Checked = True
                    enumReturnType = UserSettingsType.Primary
                Case brbSecondary.Checked = True
                    enumReturnType = UserSettingsType.Secondary
                Case brbLocalFileLoad.Checked = True
                    enumReturnType = UserSettingsType.LocalFile
            End Select

        Catch excError As Exception

            TraceException(TraceLevel.Error, excError, "", "")

        End Try

        Return enumReturnType

    End Function

    ''' <summary>
    ''' Load mode reports the label text taken from the global name; save mode reports the user's
    ''' edited text box, trimmed in both cases.
    ''' </summary>
    Public ReadOnly Property PrimaryName() As String
        Get

            If mblnLoadMode = True Then
                PrimaryName = Trim(lblPrimary.Text)
            Else
                PrimaryName = Trim(txtPrimary.Text)
            End If

        End Get
    End Property

    Public ReadOnly Property SecondaryName() As String
        Get
            If mblnLoadMode = True Then
                SecondaryName = Trim(lblSecondary.Text)
            Else
                SecondaryName = Trim(txtSecondary.Text)
            End If
        End Get
    End Property

    Public ReadOnly Property LocalFileName() As String
        Get

            ' Used when nothing is selected in load mode or the save-mode box is blank.
            Dim strLocalFileName As String = "local_settings"

            If mblnLoadMode = True AndAlso
               cboLocalFiles.Items.Count > 0 AndAlso
               cboLocalFiles.SelectedIndex >= 0 Then
                strLocalFileName = CType(cboLocalFiles.SelectedItem, String)
            ElseIf Not mblnLoadMode = True AndAlso
                   Not Trim(txtLocalFile.Text) = "" Then
                strLocalFileName = Trim(txtLocalFile.Text)
            End If

            ' An .xml extension is added unless the name already ends with one in any case: "abc"
            ' becomes "abc.xml", "prefs" becomes "prefs.xml", and "prefs.XML" is kept because Mid
            ' reads its last four characters.
            If Not strLocalFileName.Length > 4 Then
                strLocalFileName += ".xml"
            ElseIf Not Mid(strLocalFileName.ToUpper, strLocalFileName.Length - 3, 4) = ".XML" Then
                strLocalFileName += ".xml"
            End If

            ' The file always lands in the Cache folder under the host data path, for example
            ' "<data path>\Cache\prefs.xml".
            strLocalFileName = String.Format("{0}\Cache\{1}", GlobalCore.Host.GetDataPath, strLocalFileName)

            Return strLocalFileName

        End Get
    End Property

    Private Sub bbOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbOK.Click

        mblnAccepted = True

        Close()

    End Sub

    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click

        Close()

    End Sub

    Private Sub txt_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPrimary.GotFocus, txtSecondary.GotFocus

        ' Prevent these controls from accepting focus
        ' If load, force focus to a control that won't show highlighting
        If mblnLoadMode = True Then picFocus.Focus()

    End Sub

	''' <summary>
	''' Text set here is only a starting caption; DisplaySave and DisplayLoad both replace the form
	''' title.
	''' </summary>
	Protected Sub InitializeScreenText()

		brbSecondary.Text = ResourceManager.GetResourceString(Me.GetType, "Secondary")
		brbPrimary.Text = ResourceManager.GetResourceString(Me.GetType, "Primary")

		bbCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")

		txtPrimary.Text = ""
		txtSecondary.Text = ""

		lblDescription.Text = ResourceManager.GetResourceString(Me.GetType, "Description", ResourceStringFormatType.PROPER_CASE)

		Text = ResourceManager.GetResourceString(Me.GetType, "T4 - Save User Settings")

	End Sub

    Private Sub frmUserSettings_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Each Display call adds the handlers again, so removing them on close keeps them from
        ' stacking if the same instance is shown again.
        RemoveHandler brbPrimary.CheckedChanged, AddressOf RadioCheckedChanged
        RemoveHandler brbSecondary.CheckedChanged, AddressOf RadioCheckedChanged
        RemoveHandler brbLocalFileLoad.CheckedChanged, AddressOf RadioCheckedChanged
        RemoveHandler brbLocalFileSave.CheckedChanged, AddressOf RadioCheckedChanged

    End Sub

    Private Sub txtLocalFile_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLocalFile.KeyPress

        ' Rejects typed characters that Windows forbids in file names, plus the dot, so a typed
        ' name carries no extension and LocalFileName supplies ".xml".
        If InStr("\/:*?""<>|.", e.KeyChar) > 0 Then
            e.Handled = True
        End If

    End Sub

    Private Sub txtLocalFile_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLocalFile.MouseCaptureChanged

        ' Clicking into the file-name box selects the local-file save option, which in turn runs
        ' RadioCheckedChanged to update OK.
        If brbLocalFileSave.Checked = False Then
            brbLocalFileSave.Checked = True
        End If

    End Sub

    Private Sub txtLocalFile_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLocalFile.TextChanged

        If brbLocalFileSave.Checked AndAlso Trim(txtLocalFile.Text) = "" Then
            bbOK.Enabled = False
        Else
            bbOK.Enabled = True
        End If

    End Sub

    Private Sub txtPrimary_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPrimary.MouseCaptureChanged

        ' Clicking a name box in save mode selects its matching radio; load mode is excluded
        ' because a radio change there would close the dialog.
        If mblnLoadMode = False AndAlso
           brbPrimary.Checked = False Then
            brbPrimary.Checked = True
        End If

    End Sub

    Private Sub txtSecondary_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSecondary.MouseCaptureChanged

        If mblnLoadMode = False AndAlso
           brbSecondary.Checked = False Then
            brbSecondary.Checked = True
        End If

    End Sub

End Class
