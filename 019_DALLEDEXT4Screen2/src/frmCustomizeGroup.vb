' Dialog for editing a group's name and color, with labels localized through ResourceManager and
' editor colors taken from the current theme. A caller sets GroupName and GroupColor, shows the
' form, and reads both properties back once Button1 closes it with an OK result.
Imports DALLEDEX.APIPlus

Public Class frmCustomizeGroup

    Public Sub New()
        InitializeComponent()
        InitializeScreenText()

        CustomTitleBar = True

        ' Theme colors are applied only when a theme instance exists; otherwise the text box and
        ' color editor keep their designer colors.
        If Theme.HasInstance Then
            txtGroupName.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            txtGroupName.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor

            cGroupColor.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            cGroupColor.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        End If
    End Sub

    Public Property GroupName() As String
        Get
            Return txtGroupName.Text
        End Get
        Set(ByVal value As String)
            txtGroupName.Text = value
            ' Focusing and selecting the whole name means the user's first keystroke replaces the
            ' preset text.
            txtGroupName.Focus()
            txtGroupName.SelectAll()
        End Set
    End Property

    Public Property GroupColor() As Drawing.Color
        Get
            ' The editor value may be Nothing or not a Color, and either case yields Color.Empty.
            If cGroupColor.GetEditorValue() IsNot Nothing AndAlso TypeOf (cGroupColor.GetEditorValue()) Is Color Then
                Return CType(cGroupColor.GetEditorValue(), Color)
            Else
                Return Color.Empty
            End If
        End Get
        Set(ByVal value As Drawing.Color)
            cGroupColor.SetEditorValue(value)
        End Set
    End Property

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' Setting DialogResult to OK before closing lets a ShowDialog caller tell an accepted edit
        ' from other ways of closing.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Protected Sub InitializeScreenText()
        ' Label text is looked up by this form's type and an English key.
        lblGroupName.Text = ResourceManager.GetResourceString(Me.GetType(), "Group Name")
        lblGroupColor.Text = ResourceManager.GetResourceString(Me.GetType(), "Group Color")
    End Sub
End Class
