''' <summary>
''' Shared helpers that show the application's tip, confirmation and login message dialogs over an
''' owner form, plus a helper that computes a form's centre on the desktop. Each dialog helper
''' builds a fresh form and gives it a 15-point font in its existing family. It then hands the work
''' to that form's Display method. Any exception is written to Trace instead of being raised.
''' </summary>
Public Class Dialogs

#Region "Local Functions"
    Public Shared Function TryGetFormCenterOnDesktop(form As Form, ByRef center As Point) As Boolean
        ' Stays False, and center is left untouched, unless the form exists and has a nonzero
        ' window handle.
        TryGetFormCenterOnDesktop = False

        If Not form Is Nothing AndAlso form.Handle <> IntPtr.Zero Then

            ' Example: DesktopLocation (100, 50) and size 301x200 give X = 100 + 150.5 = 250.5,
            ' which CInt rounds to even as 250, and Y = 150.
            center = New Point(CInt(form.DesktopLocation.X + form.Width / 2), CInt(form.DesktopLocation.Y + form.Height / 2))
            TryGetFormCenterOnDesktop = True

        End If
    End Function
#End Region


    Public Shared Sub Tip(owner As Form, ByVal text As String, interval As Integer)
        Try
            Dim dlg As New frmTip()
            dlg.Font = New System.Drawing.Font(dlg.Font.FontFamily, 15)
            dlg.Display(owner, text, interval)
        Catch ex As Exception
            Trace.WriteLine("Dialogs::Tip Error: " & ex.ToString, "Error")
        End Try
    End Sub
    Public Shared Function Confirm(owner As Form, ByVal location As Point, ByVal text As String, ByVal title As String, Optional ByVal locatemouse As Boolean = False, Optional ByVal important As Boolean = False, Optional ByVal okonly As Boolean = False, Optional ByVal topbar As Boolean = False, Optional maxwidth As Integer = -1, Optional ByRef pblnSuppress As Boolean? = Nothing) As Boolean
        Try
            ' With no owner, or after an exception, Confirm returns the Boolean default False.
            If Not owner Is Nothing Then
                Dim dlg As New frmConfirm()
                dlg.Font = New System.Drawing.Font(dlg.Font.FontFamily, 15)
                If important Then
                    dlg.BackColor = Theme.Instance.Styles.ImportantDisplay.BackColor
                    dlg.ForeColor = Theme.Instance.Styles.ImportantDisplay.FontColor
                End If

                If topbar Then
                    ' The top-bar layout ignores location, okonly, maxwidth and pblnSuppress.
                    Confirm = dlg.DisplayTopBar(owner, text, title, locatemouse)
                Else
                    Confirm = dlg.Display(owner, location, text, title, locatemouse, okonly, True, maxwidth, pblnSuppress)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Dialogs::Confirm Error: " & ex.ToString, "Error")
        End Try
    End Function

    Public Shared Function LoginMsgBox(owner As Form, ByVal message As String, ByVal title As String, Optional sURL As String = "", Optional bHideImage As Boolean = False) As DialogResult
        Try
            Dim dlg As New frmLoginMsgBox()
            Return CType(CInt(dlg.Display(owner, message, title, sURL, bHideImage)), DialogResult)
        Catch ex As Exception
            Trace.WriteLine("Dialogs::LoginMsgBox Error: " & ex.ToString, "Error")
            ' A failure is reported to the caller as a cancelled dialog.
            Return DialogResult.Cancel
        End Try
    End Function


End Class
