Namespace FirmBoard
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFirmBoard2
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents FirmBoardGrid As FirmBoardGrid2


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        FirmBoardGrid = New FirmBoardGrid2()
        Me.SuspendLayout()
        '
        'FirmBoardGrid
        '
        FirmBoardGrid.Dock = DockStyle.Fill
        FirmBoardGrid.Location = New Point(0, 0)
        FirmBoardGrid.Name = "FirmBoardGrid"
        FirmBoardGrid.Size = New Size(692, 152)
        FirmBoardGrid.TabIndex = 0
        FirmBoardGrid.View = Definitions.FirmViewType.All
        '
        'frmFirmBoard2
        '
        Me.ClientSize = New Size(692, 152)
        Me.Controls.Add(FirmBoardGrid)
        Me.CustomTitleBar = True
        Me.Name = "frmFirmBoard2"
        Me.Text = "Firms"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
