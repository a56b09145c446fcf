Namespace OrderTicket
Partial Class frmOrderTicket
    Inherits DALLEDEX.T4Screen2.frmCore

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents otTicket As OrderTicket

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.otTicket = New DALLEDEX.T4Screen2.OrderTicket.OrderTicket()
        Me.SuspendLayout()
        '
        'otTicket
        '
        Me.otTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.otTicket.ForeColor = System.Drawing.Color.Black
        Me.otTicket.Location = New System.Drawing.Point(0, 0)
        Me.otTicket.Name = "otTicket"
        Me.otTicket.OverrideGlobalFlatStyle = True
        Me.otTicket.Pinned = False
        Me.otTicket.Size = New System.Drawing.Size(480, 100)
        Me.otTicket.State = OrderTicketState.Undefined
        Me.otTicket.TabIndex = 0
        '
        'frmOrderTicket
        '
        Me.ClientSize = New System.Drawing.Size(480, 100)
        Me.Controls.Add(Me.otTicket)
        Me.CustomTitleBar = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOrderTicket"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Order Ticket"
        Me.ResumeLayout(False)

    End Sub


End Class
End Namespace
