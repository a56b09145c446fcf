Partial Class frmMarketProfile
    Inherits DALLEDEX.T4Screen2.frmCore
    'Component overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If GlobalCore IsNot Nothing Then
                If Me.moContractPosition IsNot Nothing Then Me.moContractPosition.Dispose()
                moContractPosition = Nothing
            End If
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents pnlTabs As Panel
    Friend WithEvents CT As DALLEDEX.T4Screen2.ContractTab
    Friend WithEvents ttTips As APIPlus.BetterTip
    Friend WithEvents lblAccount As Label
    Friend WithEvents Chart As MarketProfile
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.CT = New DALLEDEX.T4Screen2.ContractTab()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.Chart = New DALLEDEX.T4Screen2.MarketProfile()
        Me.pnlTabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.CT)
        Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTabs.Location = New System.Drawing.Point(0, 0)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(489, 20)
        Me.pnlTabs.TabIndex = 2
        '
        'CT
        '
        Me.CT.BackColor = System.Drawing.SystemColors.Control
        Me.CT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CT.ForeColor = System.Drawing.Color.Black
        Me.CT.Location = New System.Drawing.Point(0, 0)
        Me.CT.Name = "CT"
        Me.CT.ShowContract = False
        Me.CT.ShowMarketFilter = True
        Me.CT.ShowMarketPicker = False
        Me.CT.ShowNewItem = True
        Me.CT.ShowProperties = True
        Me.CT.ShowSpreadEdit = False
        Me.CT.ShowTools = False
        Me.CT.ShowWindowInfo = False
        Me.CT.Size = New System.Drawing.Size(489, 20)
        Me.CT.TabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CT.TabIndex = 0
        Me.CT.TabStop = False
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'Chart
        '
        Me.Chart.BackColor = System.Drawing.SystemColors.Control
        Me.Chart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Chart.ForeColor = System.Drawing.Color.Black
        Me.Chart.Location = New System.Drawing.Point(0, 20)
        Me.Chart.Name = "Chart"
        Me.Chart.Size = New System.Drawing.Size(489, 624)
        Me.Chart.TabIndex = 3
        '
        'frmMarketProfile
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(489, 644)
        Me.Controls.Add(Me.Chart)
        Me.Controls.Add(Me.pnlTabs)
        Me.CustomTitleBar = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmMarketProfile"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Market Profile"
        Me.pnlTabs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
