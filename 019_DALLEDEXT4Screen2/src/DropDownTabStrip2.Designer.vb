Imports System.Windows.Forms

Partial Class DropDownTabStrip2
	Inherits System.Windows.Forms.UserControl

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Friend WithEvents moNoSlideHScroll As NoSlideHScroll
	Friend WithEvents pnlContainer As System.Windows.Forms.Panel

#Region " Component Designer generated code "

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.pnlContainer = New System.Windows.Forms.Panel()
		Me.moNoSlideHScroll = New DALLEDEX.T4Screen2.NoSlideHScroll()
		Me.SuspendLayout()
		'
		'pnlContainer
		'
		Me.pnlContainer.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlContainer.Location = New System.Drawing.Point(0, 0)
		Me.pnlContainer.Margin = New System.Windows.Forms.Padding(0)
		Me.pnlContainer.Name = "pnlContainer"
		Me.pnlContainer.Size = New System.Drawing.Size(265, 18)
		Me.pnlContainer.TabIndex = 0
		'
		'moNoSlideHScroll
		'
		Me.moNoSlideHScroll.AutoScaleImage = False
		Me.moNoSlideHScroll.AutoScaleText = False
		Me.moNoSlideHScroll.BackColor = System.Drawing.SystemColors.Control
		Me.moNoSlideHScroll.Border = False
		Me.moNoSlideHScroll.BorderColor = System.Drawing.Color.Gray
		Me.moNoSlideHScroll.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.moNoSlideHScroll.Dock = System.Windows.Forms.DockStyle.Right
		Me.moNoSlideHScroll.Location = New System.Drawing.Point(265, 0)
		Me.moNoSlideHScroll.MaxScrollValue = 10
		Me.moNoSlideHScroll.MinimumSize = New System.Drawing.Size(5, 5)
		Me.moNoSlideHScroll.MinScrollValue = 1
		Me.moNoSlideHScroll.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.moNoSlideHScroll.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.moNoSlideHScroll.Name = "moNoSlideHScroll"
		Me.moNoSlideHScroll.ScrollValue = 0
		Me.moNoSlideHScroll.Size = New System.Drawing.Size(31, 18)
		Me.moNoSlideHScroll.TabIndex = 1
		Me.moNoSlideHScroll.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'DropDownTabStrip2
		'
		Me.Controls.Add(Me.pnlContainer)
		Me.Controls.Add(Me.moNoSlideHScroll)
		Me.Name = "DropDownTabStrip2"
		Me.Size = New System.Drawing.Size(296, 18)
		Me.ResumeLayout(False)

	End Sub

#End Region

End Class
