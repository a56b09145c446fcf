''' <summary>
''' Shows a modal message dialog centred over an owner form and reports whether the user confirmed
''' with the Ok button. Display fills in the title and message, replaces the Ok button with a
''' clickable link when a URL is given, and can give the image's space to the message. The result
''' comes from mbOk, which only the Ok click handler sets, so closing by the link or the window
''' frame returns False.
''' </summary>
Public Class frmLoginMsgBox

    Private mbOk As Boolean = False

    Public Overloads Function Display(pOwner As System.Windows.Forms.Form, _
                                         psMessage As String, _
                                         psTitle As String, _
                                         sURL As String, _
                                         bHideImage As Boolean) As Boolean

        Me.SuspendLayout()

        Try
            Me.Visible = False
            ' Reset on each call so a reused form does not return an earlier True.
            mbOk = False
            ' With an empty message or no owner, nothing is shown and False is returned.
            If psMessage <> "" And Not pOwner Is Nothing Then
                lblTitle.Text = psTitle
                tbMessage.Text = psMessage
                Me.Owner = pOwner
                ' For example, an owner at Left 100 and Width 800 with a dialog Width of 400 gives
                ' X = 100 + 200 = 300.
                Me.DesktopLocation = New Point(CInt(Me.Owner.Left + (Me.Owner.Width - Me.Width) / 2), CInt(Me.Owner.Top + (Me.Owner.Height - Me.Height) / 2))
                If sURL <> "" Then
                    llURL.Text = sURL
                    llURL.Visible = True
                    btnOk.Visible = False
                End If
                If bHideImage Then
                    ' Moves the title and message up by the image height and makes the message
                    ' taller by the same amount.
                    lblTitle.Location = New Point(lblTitle.Location.X, lblTitle.Location.Y - picLockedComputer.Size.Height)
                    tbMessage.Location = New Point(tbMessage.Location.X, tbMessage.Location.Y - picLockedComputer.Size.Height)
                    tbMessage.Size = New Size(tbMessage.Size.Width, tbMessage.Size.Height + picLockedComputer.Size.Height)
                    picLockedComputer.Visible = False

                    ' Measures the wrapped text at the box's width with unbounded height, so a
                    ' scrollbar is added only when the text will not fit.
                    Dim iMessageHeight = TextRenderer.MeasureText(tbMessage.Text, tbMessage.Font, New Size(tbMessage.ClientSize.Width, Integer.MaxValue), TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl).Height
                    If iMessageHeight > tbMessage.ClientSize.Height Then
                        tbMessage.ScrollBars = ScrollBars.Vertical
                    Else
                        tbMessage.ScrollBars = ScrollBars.None
                    End If
                End If
                Me.ResumeLayout()
                Me.BringToFront()

                ' Blocks until the dialog closes.
                ShowDialog(Me.Owner)
            End If
        Catch ex As Exception
            Trace.WriteLine("frmLoginMsgBox::Display Error: " + ex.ToString, "Error")
        Finally
            Display = mbOk
        End Try
    End Function

    Protected Sub InitializeScreenText()
        btnOk.Text = ResourceManager.GetResourceString(Me.GetType, "Ok")
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As EventArgs) Handles btnOk.Click
        mbOk = True
        Close()
    End Sub

    Private Sub llURL_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llURL.LinkClicked
        Try
            ' The form closes whether or not starting the link succeeds.
            Process.Start(llURL.Text)
        Catch Ex As Exception
            TraceException(TraceLevel.Error, Ex, "", "")
        Finally
            Close()
        End Try

    End Sub
End Class
