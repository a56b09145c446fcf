Namespace AccountReport
Partial Public Class frmAccountReport
    Inherits frmCore

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents AR As AccountReportGrid
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.AR = New DALLEDEX.T4Screen2.AccountReport.AccountReportGrid
        Me.SuspendLayout()
        '
        'AR
        '
        Me.AR.Account = Nothing
        Me.AR.Accounts = Nothing
        Me.AR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AR.Location = New System.Drawing.Point(0, 0)
        Me.AR.Name = "AR"
        Me.AR.Size = New System.Drawing.Size(728, 173)
        Me.AR.TabIndex = 0
        '
        'frmAccountReport
        '
        Me.ClientSize = New System.Drawing.Size(728, 173)
        Me.Controls.Add(Me.AR)
        Me.CustomTitleBar = True
        Me.Name = "frmAccountReport"
        Me.Text = "Account Reports"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
