Partial Class frmAccountActivity
	Inherits frmCore

	' Windows Form Designer
	Private components As System.ComponentModel.IContainer

    Friend WithEvents moAccountActivityGrid As AccountActivity.AccountActivityGrid

    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        moAccountActivityGrid = New AccountActivity.AccountActivityGrid
        SuspendLayout()
        '
        'moAccountActivityGrid
        '
        moAccountActivityGrid.Account = Nothing
        moAccountActivityGrid.ActivityView = AccountActivity.AccountActivityGrid.ActivityViewType.All
        moAccountActivityGrid.Dock = DockStyle.Fill
        moAccountActivityGrid.Location = New Point(0, 0)
        moAccountActivityGrid.MyAcct = False
        moAccountActivityGrid.Name = "moAccountActivityGrid"
        moAccountActivityGrid.ShowSelectedAccount = True
        moAccountActivityGrid.Size = New Size(728, 148)
        moAccountActivityGrid.TabIndex = 0
        '
        'frmAccountActivity
        '
        ClientSize = New Size(728, 148)
        Controls.Add(moAccountActivityGrid)
        CustomTitleBar = True
        Name = "frmAccountActivity"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Account Activity"
        ResumeLayout(False)

    End Sub

End Class
