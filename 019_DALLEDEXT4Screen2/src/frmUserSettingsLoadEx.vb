' Asks for a user name in a modal themed dialog and hands the trimmed name back through a ByRef
' argument. TryLoadUserSettings styles the form from the shared Theme instance and shows it, then
' reads mblnCanceled, which only the Cancel handler sets, to decide whether the typed name counts.
Imports DALLEDEX.APIPlus

Public Class frmUserSettingsLoadEx
    Inherits frmTheme

    ''' <summary>
    ''' Only Cancel sets this, so closing through OK or the control box leaves it False and the name
    ''' is still accepted.
    ''' </summary>
    Private mblnCanceled As Boolean = False

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitializeScreenText()

    End Sub

    '''<summary><para>Tries to load the user settings</para></summary>
    Public Function TryLoadUserSettings(ByVal owner As Form, ByRef username As String, ByRef settingstype As UserSettingsType) As Boolean

        Try
            TopMost = True
            Text = GetResourceString(Me.GetType(), "Load User's Settings")
            ControlBox = True
            lblUserName.Text = GetResourceString(Me.GetType(), "User Name", ResourceStringFormatType.FirstCapital)
            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            pnlBorder.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
            If owner Is Nothing Then
                ShowDialog()
            Else
                ShowDialog(owner)
            End If

            ' Yields True only when not canceled and the trimmed name is non-blank; for example "
            ' bob " becomes "bob", while on False username keeps its incoming value.
            If Not mblnCanceled Then
                Dim name As String = txtUserName.Text().Trim()
                If Not String.IsNullOrWhiteSpace(name) Then
                    username = name
                    Return True
                End If
            End If
        Catch ex As Exception
            ' Any exception is traced and then falls through to return False.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return False

    End Function

#Region " Controls "

    Private Sub bbOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbOK.Click
        Close()
    End Sub

    Private Sub bbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        mblnCanceled = True
        Close()
    End Sub

#End Region

#Region " screen text "

    Protected Sub InitializeScreenText()
        Me.bbCancel.Text = GetResourceString(Me.GetType(), "Cancel")
        Me.Text = GetResourceString(Me.GetType(), "Load User's Settings")
    End Sub

#End Region

    Private Sub txtUserName_TextChanged(sender As Object, e As EventArgs) Handles txtUserName.TextChanged
        ' Keeps OK disabled while the box is empty or whitespace-only.
        If String.IsNullOrWhiteSpace(txtUserName.Text()) Then
            bbOK.Enabled = False
        Else
            bbOK.Enabled = True
        End If
    End Sub
End Class
