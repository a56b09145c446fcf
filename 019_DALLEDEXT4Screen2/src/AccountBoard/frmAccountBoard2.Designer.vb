Imports T4.Definitions

Namespace AccountBoard
    Partial Class frmAccountBoard2
        Inherits frmCore

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend WithEvents AccountBoardGrid As AccountBoardGrid2

        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.AccountBoardGrid = New DALLEDEX.T4Screen2.AccountBoard.AccountBoardGrid2()
            Me.SuspendLayout()
            '
            'AccountBoardGrid
            '
            Me.AccountBoardGrid.AccountView = Definitions.AccountViewType.All
            Me.AccountBoardGrid.Dock = System.Windows.Forms.DockStyle.Fill
            Me.AccountBoardGrid.Location = New System.Drawing.Point(0, 0)
            Me.AccountBoardGrid.Name = "AccountBoardGrid"
            Me.AccountBoardGrid.Size = New System.Drawing.Size(692, 152)
            Me.AccountBoardGrid.TabIndex = 0
            '
            'frmAccountBoard2
            '
            Me.CustomTitleBar = True
            Me.ClientSize = New System.Drawing.Size(692, 152)
            Me.Controls.Add(Me.AccountBoardGrid)
            Me.Name = "frmAccountBoard2"
            Me.Text = "Accounts"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
