Namespace ContractHistory
Partial Class frmContractHistory
#Region "Windows Form Designer generated code "
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.pnlNonTabs = New System.Windows.Forms.Panel()
    Me.OH = New DALLEDEX.T4Screen2.ContractHistory.ContractHistoryGrid
    Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
    Me.pnlNonTabs.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlNonTabs
    '
    Me.pnlNonTabs.Controls.Add(Me.OH)
    Me.pnlNonTabs.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlNonTabs.Location = New System.Drawing.Point(0, 0)
    Me.pnlNonTabs.Name = "pnlNonTabs"
    Me.pnlNonTabs.Size = New System.Drawing.Size(301, 530)
    Me.pnlNonTabs.TabIndex = 35
    '
    'OH
    '
    Me.OH.Dock = System.Windows.Forms.DockStyle.Fill
    Me.OH.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.OH.HighlightFilter = DALLEDEX.OptionsMath.CallPutType.None
    Me.OH.HighlightNetEdgeFilter = New Decimal(New Integer() {0, 0, 0, 0})
    Me.OH.Location = New System.Drawing.Point(0, 0)
    Me.OH.Name = "OH"
    Me.OH.NetEdgeFilter = New Decimal(New Integer() {0, 0, 0, 0})
    Me.OH.OneClickContractWindow = True
    Me.OH.ShowRFQs = True
    Me.OH.Size = New System.Drawing.Size(301, 530)
    Me.OH.TabIndex = 0
    Me.OH.TradeType = TradeDisplayType.None
    Me.OH.TradeVolumeSound = DALLEDEX.APIPlus.AlertSoundType.None
    Me.OH.TradeVolumeSoundFileName = "C:\Program Files (x86)\Microsoft Visual Studio 12.0\Common7\IDE\Audio\Alert_OnCont" &
    "ractTrade.wav"
    Me.OH.VolumeFilter = DALLEDEX.OptionsMath.CallPutType.Call_Put
    '
    'ttTips
    '
    Me.ttTips.AutoPopDelay = 2000
    Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
    Me.ttTips.ReshowDelay = 4000
    '
    'frmOptionHistory
    '
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(301, 530)
    Me.Controls.Add(Me.pnlNonTabs)
    Me.CustomTitleBar = True
    Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Name = "frmOptionHistory"
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Contract History"
    Me.pnlNonTabs.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Dim components As System.ComponentModel.IContainer
  Friend WithEvents pnlNonTabs As System.Windows.Forms.Panel
  Friend WithEvents OH As ContractHistoryGrid
    Friend WithEvents ttTips As APIPlus.BetterTip
#End Region

End Class
End Namespace
