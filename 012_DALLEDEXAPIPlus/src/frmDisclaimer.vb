Friend Class frmDisclaimer

	Private mblnAgreed As Boolean

	Public Sub New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' Revise the text displayed on screen
        initializeScreenText()

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
    End Sub

    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
        MyBase.OnLayout(levent)

        ' Set button to Flat look
        btnAgree.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        btnAgree.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        btnAgree.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        btnAgree.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        btnAgree.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        btnAgree.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        btnAgree.FlatStyle = Windows.Forms.FlatStyle.Flat

        btnDisagree.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        btnDisagree.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        btnDisagree.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        btnDisagree.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        btnDisagree.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        btnDisagree.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        btnDisagree.FlatStyle = Windows.Forms.FlatStyle.Flat
    End Sub

    ' <summary>
    ' Display the form centered on the calling position
    ' </summary>
    Public Function Display(ByVal poHost As Host, Optional ByVal psTitle As String = "") As Boolean


        Try
            ' Get the file specific to that user's firm (Firm.rtf)

            If Not poHost Is Nothing Then
                Dim sFileName As String = poHost.Settings.FirmURL & "\Disclaimers\" & poHost.UserData.Firm & ".rtf"
                sFileName = Replace(sFileName, "\", "/")
                Dim myHttpWebRequest As System.Net.WebRequest = System.Net.WebRequest.Create((sFileName))
                myHttpWebRequest.Timeout = 10000
                Dim myHttpWebResponse As System.Net.WebResponse = myHttpWebRequest.GetResponse()
                Try
                    Dim disclaimerStream As System.IO.Stream = myHttpWebResponse.GetResponseStream()
                    Using disclaimerStreamReader As System.IO.StreamReader = New System.IO.StreamReader(disclaimerStream)
                        rtfDisclaimer.Rtf = disclaimerStreamReader.ReadToEnd
                    End Using
                Finally
                    myHttpWebResponse.Close()
                End Try
            End If

            btnDisagree.Focus()

            ShowDialog()
        Catch ex As Exception
            mblnAgreed = True
        End Try

        Return mblnAgreed

    End Function

    Private Sub btnAgree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAgree.Click

        ' Mark the user as having agreed to the Disclaimer
        mblnAgreed = True
        Close()

    End Sub

    Private Sub btnDisagree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisagree.Click

        ' Mark the user as having disagreed to the Disclaimer
        Close


    End Sub

    ' Set focus to the disagree button for default
    Private Sub rtfDisclaimer_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtfDisclaimer.GotFocus

        btnDisagree.Focus()

    End Sub

    ' <summary>
    ' Initialize the on-screen texts
    ' </summary>
    Protected Sub initializeScreenText()

        btnDisagree.Text = ResourceManager.GetResourceString(Me.GetType(), "No") & ", " & ResourceManager.GetResourceString(Me.GetType(), "I Disagree")
        btnAgree.Text = ResourceManager.GetResourceString(Me.GetType(), "Yes") & ", " & ResourceManager.GetResourceString(Me.GetType(), "I Agree")

        Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Disclaimer")


    End Sub

End Class
