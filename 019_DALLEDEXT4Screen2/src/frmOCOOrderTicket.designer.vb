Partial Class frmOCOOrderTicket
    Inherits DALLEDEX.T4Screen2.frmCore

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Windows Form Designer support
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOCOOrderTicket))
        Me.lotTicket = New DALLEDEX.T4Screen2.OCOOrderTicket
        Me.SuspendLayout()
        '
        'lotTicket
        '
        Me.lotTicket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lotTicket.Location = New System.Drawing.Point(0, 0)
        Me.lotTicket.Name = "lotTicket"
        Me.lotTicket.OrderLink = Global.DALLEDEX.OrderLink.None
        Me.lotTicket.Size = New System.Drawing.Size(608, 141)
        Me.lotTicket.TabIndex = 1
        Me.lotTicket.OverrideGlobalFlatStyle = True
        '
        'frmOCOOrderTicket
        '
        Me.ClientSize = New System.Drawing.Size(608, 141)
        Me.Controls.Add(Me.lotTicket)
        Me.CustomTitleBar = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOCOOrderTicket"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OCO Order Ticket"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lotTicket As DALLEDEX.T4Screen2.OCOOrderTicket
End Class
