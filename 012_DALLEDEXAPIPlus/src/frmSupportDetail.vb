Option Strict On

Public Class frmSupportDetail

    ''' <summary>
    ''' Support contact dialog. Its title stays blank until Display sets it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.Text = ""

        btnOk.Text = ResourceManager.GetResourceString(Me.GetType, "OK")

        ' Add any initialization after the InitializeComponent() call.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        Me.UpdateStyles()

        ' -- The prevents the MinimizeBox
        Me.MinimizeBox = False
        ' -- The prevents the MaximizeBox
        Me.MaximizeBox = False

    End Sub

    Protected Overrides Sub OnLayout(levent As System.Windows.Forms.LayoutEventArgs)

        ' Theme colours are reapplied after every layout pass, so a theme change shows at the next
        ' layout.
        MyBase.OnLayout(levent)

        MarkupLabel1.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        MarkupLabel1.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

        btnOk.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        btnOk.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        btnOk.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        btnOk.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        btnOk.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        btnOk.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        ' The FlatAppearance colours take effect only while the style is Flat.
        btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    End Sub

    Public Overloads Sub Display(pstrTitle As String, pstrMessage As String, poHost As Host, Optional pOwner As System.Windows.Forms.Form = Nothing)

        Me.Text = pstrTitle

        ' The message is inserted as markup without escaping, and the host's contact details are
        ' appended unchanged. poHost must not be Nothing.
        Me.MarkupLabel1.Text = String.Format("<p>{0}</p>{1}", pstrMessage, poHost.Settings.SupportDetails.ContactDetails)

        If pOwner IsNot Nothing Then
            ' -- By setting the StartPosition to CenterParent
            ' -- the Form will automatically center to the Owner.
            ' -- This could be used on the MDI Form or on any other Form.
            Me.StartPosition = FormStartPosition.CenterParent
            ' Modal, so Display returns only after the dialog closes.
            Me.ShowDialog(pOwner)
        Else
            ' -- Since the Owner could not be determined then center to the screen.
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.ShowDialog()

        End If
    End Sub

    ''' <summary>
    ''' btnOk is also the Cancel button with DialogResult Cancel, so Escape closes the dialog as
    ''' well.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub


    Private Sub MarkupLabel1_AnchorClick(sender As System.Object, e As DALLEDEX.T4Grid.TextRendering.AnchorClickEventArgs) Handles MarkupLabel1.AnchorClick
        Try
            ' Anchors with no href, or only whitespace, are ignored.
            If e.Anchor IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Anchor.HRef) Then
                ' Show the link.
                System.Diagnostics.Process.Start(e.Anchor.HRef)
            End If
        Catch ex As Exception
            ' A link that fails to start is only traced, with the message but no stack, and the
            ' dialog stays open.
            System.Diagnostics.Trace.WriteLine(String.Format("frmSupportDetail::MarkupLable1_AnchorClick Error: {0}", ex.Message))
        End Try

    End Sub
End Class
