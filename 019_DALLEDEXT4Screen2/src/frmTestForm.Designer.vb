<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTest
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTest))
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.ToolStripEX1 = New DALLEDEX.APIPlus.ToolStripEX()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.NumPicker31 = New DALLEDEX.T4Screen2.NumPicker2()
        Me.ToolStripEX1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'ToolStripEX1
        '
        Me.ToolStripEX1.ClickThrough = True
        Me.ToolStripEX1.EnablementSuffix = ""
        Me.ToolStripEX1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1})
        Me.ToolStripEX1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripEX1.Name = "ToolStripEX1"
        Me.ToolStripEX1.Size = New System.Drawing.Size(385, 25)
        Me.ToolStripEX1.TabIndex = 0
        Me.ToolStripEX1.Text = "ToolStripEX1"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        '
        'NumPicker31
        '
        Me.NumPicker31.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NumPicker31.BackColor = System.Drawing.SystemColors.Control
        Me.NumPicker31.BackColorDynamic = System.Drawing.Color.Empty
        Me.NumPicker31.BorderColor = System.Drawing.Color.Black
        Me.NumPicker31.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.NumPicker31.DropDownForeColor = System.Drawing.Color.Black
        Me.NumPicker31.EditorBackColor = System.Drawing.Color.White
        Me.NumPicker31.EditorForeColor = System.Drawing.Color.Black
        Me.NumPicker31.EnableDropDown = True
        Me.NumPicker31.ForeColor = System.Drawing.Color.Black
        Me.NumPicker31.HighlightOnFocus = False
        Me.NumPicker31.Location = New System.Drawing.Point(12, 74)
        Me.NumPicker31.Market = Nothing
        Me.NumPicker31.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.NumPicker31.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.NumPicker31.Name = "NumPicker31"
        Me.NumPicker31.Pad = PadType.First_Tab_Values
        Me.NumPicker31.Padding = New System.Windows.Forms.Padding(1)
        Me.NumPicker31.PadFixedSizeIndex = 0
        Me.NumPicker31.PadOrientation = PadOrientationType.Left
        Me.NumPicker31.ReadOnly = False
        Me.NumPicker31.Size = New System.Drawing.Size(313, 85)
        Me.NumPicker31.TabIndex = 1
        Me.NumPicker31.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumPicker31.TextFieldWidth = 275
        Me.NumPicker31.UnroundedPrice = False
        Me.NumPicker31.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'frmTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(385, 260)
        Me.Controls.Add(Me.NumPicker31)
        Me.Controls.Add(Me.ToolStripEX1)
        Me.Name = "frmTest"
        Me.Text = "frmTest"
        Me.ToolStripEX1.ResumeLayout(False)
        Me.ToolStripEX1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents ToolStripEX1 As DALLEDEX.APIPlus.ToolStripEX
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents NumPicker31 As NumPicker2
End Class
