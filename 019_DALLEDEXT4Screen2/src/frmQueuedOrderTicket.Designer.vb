<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQueuedOrderTicket
    Inherits frmCore

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.qotTicket = New DALLEDEX.T4Screen2.QueuedOrderTicket()
        Me.SuspendLayout()
        '
        'qotTicket
        '
        Me.qotTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.qotTicket.Location = New System.Drawing.Point(0, 0)
        Me.qotTicket.Name = "qotTicket"
        Me.qotTicket.Size = New System.Drawing.Size(635, 462)
        Me.qotTicket.TabIndex = 0
        '
        'frmQueuedOrderTicket
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(635, 462)
        Me.Controls.Add(Me.qotTicket)
        Me.CustomTitleBar = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Name = "frmQueuedOrderTicket"
        Me.ShowIcon = False
        Me.Text = "Manage Queued Order"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents qotTicket As QueuedOrderTicket
End Class
