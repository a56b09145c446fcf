Namespace ContractWindow
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmContract
        Inherits DALLEDEX.T4Screen2.frmCore

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
            Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
            Me.apPosition = New DALLEDEX.T4Screen2.AccountPosition2()
            Me.ladMarket = New DALLEDEX.T4Controls.MarketLadder.LadderDisplay()
            Me.vbPad = New DALLEDEX.T4Screen2.VolumeButtons()
            Me.SuspendLayout()
            '
            'apPosition
            '
            Me.apPosition.ContextMenuStrip = Me.mnuContext
            Me.apPosition.Dock = DockStyle.Top
            Me.apPosition.Name = "apPosition"
            Me.apPosition.Size = New System.Drawing.Size(220, 40)
            Me.apPosition.TabIndex = 0
            '
            'ladMarket
            '
            Me.ladMarket.Dock = DockStyle.Fill
            Me.ladMarket.Name = "ladMarket"
            Me.ladMarket.TabIndex = 1
            '
            'vbPad
            '
            Me.vbPad.Dock = DockStyle.Bottom
            Me.vbPad.Name = "vbPad"
            Me.vbPad.Size = New System.Drawing.Size(220, 96)
            Me.vbPad.TabIndex = 2
            '
            'mnuContext
            '
            Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProperties})
            Me.mnuContext.Name = "mnuContext"
            '
            'mnuProperties
            '
            Me.mnuProperties.Name = "mnuProperties"
            Me.mnuProperties.Text = "Properties..."
            '
            'frmContract
            '
            Me.AutoScaleMode = AutoScaleMode.None
            Me.ClientSize = New System.Drawing.Size(220, 560)
            Me.Controls.Add(Me.ladMarket)
            Me.Controls.Add(Me.vbPad)
            Me.Controls.Add(Me.apPosition)
            Me.CustomTitleBar = True
            Me.Name = "frmContract"
            Me.Text = "Contract"
            Me.ResumeLayout(False)
        End Sub

        Friend WithEvents apPosition As DALLEDEX.T4Screen2.AccountPosition2
        Friend WithEvents ladMarket As DALLEDEX.T4Controls.MarketLadder.LadderDisplay
        Friend WithEvents vbPad As DALLEDEX.T4Screen2.VolumeButtons
        Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
        Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem

    End Class
End Namespace
