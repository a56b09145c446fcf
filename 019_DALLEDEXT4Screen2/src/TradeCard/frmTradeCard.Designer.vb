Namespace TradeCard
Partial Class frmTradeCard
    Inherits APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If components IsNot Nothing Then components.Dispose()
                If Not mbIsDisposed Then
                    If Me.tscboAccount IsNot Nothing Then Me.tscboAccount.Dispose()
                    If moAccountComboController IsNot Nothing Then
                        moAccountComboController.Dispose()
                        moAccountComboController = Nothing
                    End If
                    If moLegEditors IsNot Nothing Then
                        For Each loLegEditor As TradeCardLegEditor In moLegEditors
                            RemoveHandler loLegEditor.Changed, AddressOf LegEditor_Changed
                            loLegEditor.Dispose()
                        Next
                        moLegEditors = Nothing
                    End If
                    mbIsDisposed = True
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlLegs = New System.Windows.Forms.Panel()
        Me.tsNets = New DALLEDEX.APIPlus.ToolStripEX()
        Me.lblRatioPremValue = New System.Windows.Forms.ToolStripLabel()
        Me.lblRatioPrem = New System.Windows.Forms.ToolStripLabel()
        Me.lblNetCash = New System.Windows.Forms.ToolStripLabel()
        Me.lblNetCashValue = New System.Windows.Forms.ToolStripLabel()
        Me.tsControls = New DALLEDEX.APIPlus.ToolStripEX()
        Me.btnCancel = New System.Windows.Forms.ToolStripButton()
        Me.btnSubmitTrade = New System.Windows.Forms.ToolStripButton()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.btnFlipBuySell = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.lblQuantity = New System.Windows.Forms.ToolStripLabel()
        Me.npStrategyQuantity = New DALLEDEX.T4Screen2.ToolStripNumPicker()
        Me.lblAccount = New System.Windows.Forms.ToolStripLabel()
        Me.tscboAccount = New DALLEDEX.APIPlus.ToolStripAccountComboHost()
        Me.txtFocus = New System.Windows.Forms.ToolStripTextBox()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.tsNets.SuspendLayout()
        Me.tsControls.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlLegs
        '
        Me.pnlLegs.AutoScroll = True
        Me.pnlLegs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLegs.Location = New System.Drawing.Point(0, 50)
        Me.pnlLegs.Name = "pnlLegs"
        Me.pnlLegs.Size = New System.Drawing.Size(369, 186)
        Me.pnlLegs.TabIndex = 1
        '
        'tsNets
        '
        Me.tsNets.ClickThrough = True
        Me.tsNets.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsNets.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsNets.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblRatioPremValue, Me.lblRatioPrem, Me.lblNetCash, Me.lblNetCashValue})
        Me.tsNets.Location = New System.Drawing.Point(0, 25)
        Me.tsNets.Name = "tsNets"
        Me.tsNets.Size = New System.Drawing.Size(369, 25)
        Me.tsNets.TabIndex = 78
        Me.tsNets.Text = "ToolStrip1"
        '
        'lblRatioPremValue
        '
        Me.lblRatioPremValue.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblRatioPremValue.AutoSize = False
        Me.lblRatioPremValue.Name = "lblRatioPremValue"
        Me.lblRatioPremValue.Size = New System.Drawing.Size(100, 19)
        Me.lblRatioPremValue.Text = "Ratio Prem"
        Me.lblRatioPremValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblRatioPrem
        '
        Me.lblRatioPrem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblRatioPrem.Margin = New System.Windows.Forms.Padding(8, 1, 0, 2)
        Me.lblRatioPrem.Name = "lblRatioPrem"
        Me.lblRatioPrem.Size = New System.Drawing.Size(20, 22)
        Me.lblRatioPrem.Text = "P :"
        '
        'lblNetCash
        '
        Me.lblNetCash.Margin = New System.Windows.Forms.Padding(8, 1, 0, 2)
        Me.lblNetCash.Name = "lblNetCash"
        Me.lblNetCash.Size = New System.Drawing.Size(27, 22)
        Me.lblNetCash.Text = "NC:"
        '
        'lblNetCashValue
        '
        Me.lblNetCashValue.AutoSize = False
        Me.lblNetCashValue.Name = "lblNetCashValue"
        Me.lblNetCashValue.Size = New System.Drawing.Size(100, 19)
        Me.lblNetCashValue.Text = "Net Cash"
        Me.lblNetCashValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsControls
        '
        Me.tsControls.ClickThrough = True
        Me.tsControls.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tsControls.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnCancel, Me.btnSubmitTrade})
        Me.tsControls.Location = New System.Drawing.Point(0, 236)
        Me.tsControls.Name = "tsControls"
        Me.tsControls.Size = New System.Drawing.Size(369, 25)
        Me.tsControls.TabIndex = 77
        Me.tsControls.Text = "ToolStrip1"
        '
        'btnCancel
        '
        Me.btnCancel.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnCancel.AutoSize = False
        Me.btnCancel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnCancel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(5, 1, 5, 2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(70, 22)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.ToolTipText = "Clear Everything"
        '
        'btnSubmitTrade
        '
        Me.btnSubmitTrade.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnSubmitTrade.AutoSize = False
        Me.btnSubmitTrade.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnSubmitTrade.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSubmitTrade.Margin = New System.Windows.Forms.Padding(5, 1, 0, 2)
        Me.btnSubmitTrade.Name = "btnSubmitTrade"
        Me.btnSubmitTrade.Padding = New System.Windows.Forms.Padding(7, 0, 7, 0)
        Me.btnSubmitTrade.Size = New System.Drawing.Size(70, 22)
        Me.btnSubmitTrade.Text = "Submit"
        '
        'tsTools
        '
        Me.tsTools.ClickThrough = True
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnFlipBuySell, Me.lblQuantity, Me.npStrategyQuantity, Me.lblAccount, Me.tscboAccount, Me.txtFocus})
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.Size = New System.Drawing.Size(369, 25)
        Me.tsTools.TabIndex = 76
        Me.tsTools.Text = "ToolStrip1"
        '
        'btnFlipBuySell
        '
        Me.btnFlipBuySell.AutoPopDelay = 2000
        Me.btnFlipBuySell.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFlipBuySell.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFlipBuySell.Margin = New System.Windows.Forms.Padding(4, 1, 0, 2)
        Me.btnFlipBuySell.MinSize = New System.Drawing.Size(0, 0)
        Me.btnFlipBuySell.Name = "btnFlipBuySell"
        Me.btnFlipBuySell.Size = New System.Drawing.Size(22, 22)
        Me.btnFlipBuySell.Text = "ToolStripButton1"
        '
        'lblQuantity
        '
        Me.lblQuantity.Margin = New System.Windows.Forms.Padding(5, 1, 0, 2)
        Me.lblQuantity.Name = "lblQuantity"
        Me.lblQuantity.Size = New System.Drawing.Size(22, 22)
        Me.lblQuantity.Text = "Q :"
        '
        'npStrategyQuantity
        '
        Me.npStrategyQuantity.AutoSize = False
        Me.npStrategyQuantity.BackColor = System.Drawing.SystemColors.Control
        Me.npStrategyQuantity.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.npStrategyQuantity.ForeColor = System.Drawing.Color.Black
        Me.npStrategyQuantity.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.npStrategyQuantity.Name = "npStrategyQuantity"
        Me.npStrategyQuantity.Size = New System.Drawing.Size(100, 20)
        '
        'lblAccount
        '
        Me.lblAccount.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(34, 22)
        Me.lblAccount.Text = "Acct:"
        '
        'tscboAccount
        '
        Me.tscboAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tscboAccount.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.tscboAccount.MaxDropDownItems = 8
        Me.tscboAccount.Name = "tscboAccount"
        Me.tscboAccount.SelectedItem = Nothing
        Me.tscboAccount.Size = New System.Drawing.Size(120, 25)
        '
        'txtFocus
        '
        Me.txtFocus.Name = "txtFocus"
        Me.txtFocus.Size = New System.Drawing.Size(0, 25)
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'frmTradeCard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(369, 261)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlLegs)
        Me.Controls.Add(Me.tsNets)
        Me.Controls.Add(Me.tsControls)
        Me.Controls.Add(Me.tsTools)
        Me.CustomTitleBar = True
        Me.Name = "frmTradeCard"
        Me.ShowIcon = False
        Me.Text = "Trade Card"
        Me.tsNets.ResumeLayout(False)
        Me.tsNets.PerformLayout()
        Me.tsControls.ResumeLayout(False)
        Me.tsControls.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlLegs As System.Windows.Forms.Panel
    Friend WithEvents tsTools As APIPlus.ToolStripEX
    Friend WithEvents npStrategyQuantity As ToolStripNumPicker
    Friend WithEvents tsControls As APIPlus.ToolStripEX
    Friend WithEvents btnCancel As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSubmitTrade As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblQuantity As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnFlipBuySell As APIPlus.ToolStripBetterButton
    Friend WithEvents tsNets As APIPlus.ToolStripEX
    Friend WithEvents lblNetCashValue As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblNetCash As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblRatioPrem As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblRatioPremValue As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblAccount As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tscboAccount As APIPlus.ToolStripAccountComboHost
    Friend WithEvents txtFocus As System.Windows.Forms.ToolStripTextBox
    Private WithEvents ttTips As APIPlus.BetterTip
End Class
End Namespace
