Namespace TradeCard
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class TradeCardLegEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                If Not mbIsDisposed Then mbIsDisposed = True
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Friend WithEvents lblDescription As APIPlus.BetterLabel2

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDescription = New APIPlus.BetterLabel2()
        Me.lblLegQuantity = New APIPlus.BetterLabel2()
        Me.btnTheoUp = New APIPlus.BetterButton2()
        Me.btnTheo = New APIPlus.BetterButton2()
        Me.btnTheoDown = New APIPlus.BetterButton2()
        Me.btnBuy = New APIPlus.BetterButton2()
        Me.btnSell = New APIPlus.BetterButton2()
        Me.bbQuantityDown = New APIPlus.BetterButton2()
        Me.bbQuantityUp = New APIPlus.BetterButton2()
        Me.SuspendLayout()
        '
        'lblDescription
        '
        Me.lblDescription.AutoEllipsis = True
        Me.lblDescription.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblDescription.Location = New System.Drawing.Point(71, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.ShowBorder = False
        Me.lblDescription.Size = New System.Drawing.Size(105, 18)
        Me.lblDescription.TabIndex = 28
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDescription.OverrideGlobalFlatStyle = True
        '
        'lblLegQuantity
        '
        Me.lblLegQuantity.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.lblLegQuantity.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblLegQuantity.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLegQuantity.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblLegQuantity.Location = New System.Drawing.Point(0, 0)
        Me.lblLegQuantity.Name = "lblLegQuantity"
        Me.lblLegQuantity.ShowBorder = True
        Me.lblLegQuantity.Size = New System.Drawing.Size(43, 18)
        Me.lblLegQuantity.TabIndex = 25
        Me.lblLegQuantity.Text = "999999"
        Me.lblLegQuantity.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnTheoUp
        '
        Me.btnTheoUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnTheoUp.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnTheoUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnTheoUp.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnTheoUp.FlatAppearance.BorderSize = 0
        Me.btnTheoUp.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnTheoUp.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnTheoUp.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnTheoUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTheoUp.Location = New System.Drawing.Point(176, 0)
        Me.btnTheoUp.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnTheoUp.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnTheoUp.Name = "btnTheoUp"
        Me.btnTheoUp.Size = New System.Drawing.Size(14, 18)
        Me.btnTheoUp.SpecialButton = APIPlus.SpecialButtonType.IncrementUp
        Me.btnTheoUp.TabIndex = 34
        Me.btnTheoUp.ToolTipText = Nothing
        Me.btnTheoUp.UseVisualStyleBackColor = True
        '
        'btnTheo
        '
        Me.btnTheo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnTheo.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnTheo.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnTheo.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnTheo.FlatAppearance.BorderSize = 0
        Me.btnTheo.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnTheo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnTheo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnTheo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTheo.Location = New System.Drawing.Point(190, 0)
        Me.btnTheo.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnTheo.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnTheo.Name = "btnTheo"
        Me.btnTheo.Size = New System.Drawing.Size(60, 18)
        Me.btnTheo.TabIndex = 33
        Me.btnTheo.Text = "Theo"
        Me.btnTheo.ToolTipText = Nothing
        Me.btnTheo.UseVisualStyleBackColor = True
        '
        'btnTheoDown
        '
        Me.btnTheoDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnTheoDown.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnTheoDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnTheoDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnTheoDown.FlatAppearance.BorderSize = 0
        Me.btnTheoDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnTheoDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnTheoDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnTheoDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTheoDown.Location = New System.Drawing.Point(250, 0)
        Me.btnTheoDown.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnTheoDown.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnTheoDown.Name = "btnTheoDown"
        Me.btnTheoDown.Size = New System.Drawing.Size(14, 18)
        Me.btnTheoDown.SpecialButton = APIPlus.SpecialButtonType.IncrementDown
        Me.btnTheoDown.TabIndex = 35
        Me.btnTheoDown.ToolTipText = Nothing
        Me.btnTheoDown.UseVisualStyleBackColor = True
        '
        'btnBuy
        '
        Me.btnBuy.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnBuy.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnBuy.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnBuy.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnBuy.FlatAppearance.BorderSize = 0
        Me.btnBuy.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnBuy.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnBuy.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnBuy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBuy.ForeColor = System.Drawing.Color.Blue
        Me.btnBuy.Location = New System.Drawing.Point(264, 0)
        Me.btnBuy.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnBuy.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnBuy.Name = "btnBuy"
        Me.btnBuy.Size = New System.Drawing.Size(16, 18)
        Me.btnBuy.TabIndex = 30
        Me.btnBuy.Text = "B"
        Me.btnBuy.ToolTipText = ""
        Me.btnBuy.OverrideGlobalFlatStyle = True
        Me.btnBuy.UseVisualStyleBackColor = True
        '
        'btnSell
        '
        Me.btnSell.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnSell.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnSell.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnSell.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnSell.FlatAppearance.BorderSize = 0
        Me.btnSell.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnSell.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnSell.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnSell.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSell.ForeColor = System.Drawing.Color.Red
        Me.btnSell.Location = New System.Drawing.Point(280, 0)
        Me.btnSell.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnSell.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnSell.Name = "btnSell"
        Me.btnSell.Size = New System.Drawing.Size(16, 18)
        Me.btnSell.TabIndex = 31
        Me.btnSell.Text = "S"
        Me.btnSell.OverrideGlobalFlatStyle = True
        Me.btnSell.ToolTipText = Nothing
        Me.btnSell.UseVisualStyleBackColor = True
        '
        'bbQuantityDown
        '
        Me.bbQuantityDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbQuantityDown.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbQuantityDown.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbQuantityDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbQuantityDown.FlatAppearance.BorderSize = 0
        Me.bbQuantityDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbQuantityDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbQuantityDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbQuantityDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbQuantityDown.Location = New System.Drawing.Point(57, 0)
        Me.bbQuantityDown.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbQuantityDown.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbQuantityDown.Name = "bbQuantityDown"
        Me.bbQuantityDown.Size = New System.Drawing.Size(14, 18)
        Me.bbQuantityDown.SpecialButton = APIPlus.SpecialButtonType.IncrementDown
        Me.bbQuantityDown.TabIndex = 37
        Me.bbQuantityDown.ToolTipText = Nothing
        Me.bbQuantityDown.UseVisualStyleBackColor = True
        Me.bbQuantityDown.Visible = False
        '
        'bbQuantityUp
        '
        Me.bbQuantityUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbQuantityUp.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbQuantityUp.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbQuantityUp.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbQuantityUp.FlatAppearance.BorderSize = 0
        Me.bbQuantityUp.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbQuantityUp.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbQuantityUp.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbQuantityUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbQuantityUp.Location = New System.Drawing.Point(43, 0)
        Me.bbQuantityUp.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbQuantityUp.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbQuantityUp.Name = "bbQuantityUp"
        Me.bbQuantityUp.Size = New System.Drawing.Size(14, 18)
        Me.bbQuantityUp.SpecialButton = APIPlus.SpecialButtonType.IncrementUp
        Me.bbQuantityUp.TabIndex = 36
        Me.bbQuantityUp.ToolTipText = Nothing
        Me.bbQuantityUp.UseVisualStyleBackColor = True
        Me.bbQuantityUp.Visible = False
        '
        'TradeCardLegEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.bbQuantityDown)
        Me.Controls.Add(Me.bbQuantityUp)
        Me.Controls.Add(Me.lblLegQuantity)
        Me.Controls.Add(Me.btnTheoUp)
        Me.Controls.Add(Me.btnTheo)
        Me.Controls.Add(Me.btnTheoDown)
        Me.Controls.Add(Me.btnBuy)
        Me.Controls.Add(Me.btnSell)
        Me.Name = "TradeCardLegEditor"
        Me.Size = New System.Drawing.Size(296, 18)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblLegQuantity As APIPlus.BetterLabel2
    Friend WithEvents btnBuy As APIPlus.BetterButton2
    Friend WithEvents btnSell As APIPlus.BetterButton2
    Friend WithEvents btnTheo As APIPlus.BetterButton2
    Friend WithEvents btnTheoUp As APIPlus.BetterButton2
    Friend WithEvents btnTheoDown As APIPlus.BetterButton2
    Friend WithEvents bbQuantityUp As APIPlus.BetterButton2
    Friend WithEvents bbQuantityDown As APIPlus.BetterButton2
End Class
End Namespace
