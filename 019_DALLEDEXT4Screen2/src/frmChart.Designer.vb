Partial Class frmChart
  Inherits frmCore

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If GlobalCore IsNot Nothing Then
        If moContractPosition IsNot Nothing Then
          moContractPosition.Dispose()
        End If
        moContractPosition = Nothing
      End If

      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If

    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.IContainer

  Friend WithEvents pnlHeader As System.Windows.Forms.Panel
  Friend WithEvents CT As ContractTab
  Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
  Friend WithEvents lblAccount As System.Windows.Forms.Label
  Friend WithEvents Chart As Chart

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.pnlHeader = New System.Windows.Forms.Panel()
    Me.CT = New ContractTab()
    Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
    Me.Chart = New Chart()
    Me.pnlHeader.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlHeader
    '
    Me.pnlHeader.Controls.Add(Me.CT)
    Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
    Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
    Me.pnlHeader.Name = "pnlHeader"
    Me.pnlHeader.Size = New System.Drawing.Size(730, 20)
    Me.pnlHeader.TabIndex = 2
    '
    'CT
    '
    Me.CT.Dock = System.Windows.Forms.DockStyle.Fill
    Me.CT.Location = New System.Drawing.Point(0, 0)
    Me.CT.Name = "CT"
    Me.CT.ShowContract = False
    Me.CT.ShowMarketFilter = True
    Me.CT.ShowMarketPicker = False
    Me.CT.ShowNewItem = True
    Me.CT.ShowProperties = True
    Me.CT.ShowSpreadEdit = False
    Me.CT.ShowTools = False
    Me.CT.Size = New System.Drawing.Size(730, 20)
    Me.CT.TabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.CT.TabIndex = 0
    Me.CT.TabStop = False
    '
    'ttTips
    '
    Me.ttTips.AutoPopDelay = 2000
    Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
    Me.ttTips.ReshowDelay = 4000
    '
    'Chart
    '
    Me.Chart.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Chart.Location = New System.Drawing.Point(0, 20)
    Me.Chart.Name = "Chart"
    Me.Chart.Size = New System.Drawing.Size(730, 446)
    Me.Chart.TabIndex = 3
    '
    'frmChart
    '
    Me.CustomTitleBar = True
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(730, 466)
    Me.Controls.Add(Me.Chart)
    Me.Controls.Add(Me.pnlHeader)
    Me.DoubleBuffered = True
    Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Name = "frmChart"
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Chart"
    Me.pnlHeader.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

End Class
