<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuoteBoardChart
    Inherits ctlCoreBase

    'Form overrides dispose to clean up the component List.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ComparativeChart1 = New DALLEDEX.T4Chart.ComparativeChart.ComparativeChart()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTradeMarket = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMarketProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMarketHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPropertiesSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuChartProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsComparisonCombo = New DALLEDEX.APIPlus.ToolStripBetterComboHost()
        Me.tsQuickBarCombo = New DALLEDEX.APIPlus.ToolStripBetterComboHost()
        Me.tsStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsCompareCurrentButton = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsHistoryCompareButton = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.mnuContext.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComparativeChart1
        '
        Me.ComparativeChart1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ComparativeChart1.Location = New System.Drawing.Point(0, 23)
        Me.ComparativeChart1.Name = "ComparativeChart1"
        Me.ComparativeChart1.Size = New System.Drawing.Size(653, 267)
        Me.ComparativeChart1.TabIndex = 0
        Me.ComparativeChart1.TabStop = False
        Me.ComparativeChart1.Text = "ComparativeChart1"
        '
        'mnuContext
        '
        Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTradeMarket, Me.mnuChart, Me.mnuMarketProfile, Me.mnuMarketHistory, Me.mnuPropertiesSeparator, Me.mnuChartProperties})
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.Size = New System.Drawing.Size(162, 120)
        '
        'mnuTradeMarket
        '
        Me.mnuTradeMarket.Name = "mnuTradeMarket"
        Me.mnuTradeMarket.Size = New System.Drawing.Size(161, 22)
        Me.mnuTradeMarket.Text = "Trade Contract..."
        '
        'mnuChart
        '
        Me.mnuChart.Name = "mnuChart"
        Me.mnuChart.Size = New System.Drawing.Size(161, 22)
        Me.mnuChart.Text = "Chart..."
        '
        'mnuMarketProfile
        '
        Me.mnuMarketProfile.Name = "mnuMarketProfile"
        Me.mnuMarketProfile.Size = New System.Drawing.Size(161, 22)
        Me.mnuMarketProfile.Text = "Market Profile..."
        '
        'mnuMarketHistory
        '
        Me.mnuMarketHistory.Name = "mnuMarketHistory"
        Me.mnuMarketHistory.Size = New System.Drawing.Size(161, 22)
        Me.mnuMarketHistory.Text = "Market History..."
        '
        'mnuPropertiesSeparator
        '
        Me.mnuPropertiesSeparator.Name = "mnuPropertiesSeparator"
        Me.mnuPropertiesSeparator.Size = New System.Drawing.Size(158, 6)
        '
        'mnuChartProperties
        '
        Me.mnuChartProperties.Name = "mnuChartProperties"
        Me.mnuChartProperties.Size = New System.Drawing.Size(161, 22)
        Me.mnuChartProperties.Text = "Chart Properties"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.AutoSize = False
        Me.StatusStrip1.Dock = System.Windows.Forms.DockStyle.Top
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsComparisonCombo, Me.tsQuickBarCombo, Me.tsStatusLabel, Me.tsCompareCurrentButton, Me.tsHistoryCompareButton})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 0)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(653, 23)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsComparisonCombo
        '
        Me.tsComparisonCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.tsComparisonCombo.MaxDropDownItems = 8
        Me.tsComparisonCombo.Name = "tsComparisonCombo"
        Me.tsComparisonCombo.SelectedItem = Nothing
        Me.tsComparisonCombo.Size = New System.Drawing.Size(121, 21)
        '
        'tsQuickBarCombo
        '
        Me.tsQuickBarCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.tsQuickBarCombo.MaxDropDownItems = 8
        Me.tsQuickBarCombo.Name = "tsQuickBarCombo"
        Me.tsQuickBarCombo.SelectedItem = Nothing
        Me.tsQuickBarCombo.Size = New System.Drawing.Size(121, 21)
        '
        'tsStatusLabel
        '
        Me.tsStatusLabel.Name = "tsStatusLabel"
        Me.tsStatusLabel.Size = New System.Drawing.Size(319, 18)
        Me.tsStatusLabel.Spring = True
        Me.tsStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsCompareCurrentButton
        '
        Me.tsCompareCurrentButton.Checked = True
        Me.tsCompareCurrentButton.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tsCompareCurrentButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsCompareCurrentButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsCompareCurrentButton.Margin = New System.Windows.Forms.Padding(0)
        Me.tsCompareCurrentButton.Name = "tsCompareCurrentButton"
        Me.tsCompareCurrentButton.Size = New System.Drawing.Size(23, 23)
        Me.tsCompareCurrentButton.Text = "ToolStripButton2"
        '
        'tsHistoryCompareButton
        '
        Me.tsHistoryCompareButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsHistoryCompareButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsHistoryCompareButton.Margin = New System.Windows.Forms.Padding(0)
        Me.tsHistoryCompareButton.Name = "tsHistoryCompareButton"
        Me.tsHistoryCompareButton.Size = New System.Drawing.Size(23, 23)
        Me.tsHistoryCompareButton.Text = "ToolStripButton2"
        '
        'QuoteBoardChart
        '
        Me.Controls.Add(Me.ComparativeChart1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Name = "QuoteBoardChart"
        Me.Size = New System.Drawing.Size(653, 290)
        Me.mnuContext.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ComparativeChart1 As DALLEDEX.T4Chart.ComparativeChart.ComparativeChart
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuTradeMarket As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMarketProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMarketHistory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPropertiesSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuChartProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsComparisonCombo As DALLEDEX.APIPlus.ToolStripBetterComboHost
    Friend WithEvents tsQuickBarCombo As DALLEDEX.APIPlus.ToolStripBetterComboHost
    Friend WithEvents tsStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsCompareCurrentButton As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents tsHistoryCompareButton As DALLEDEX.APIPlus.ToolStripBetterButton

End Class
