Namespace OptionSheet
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Class frmOptionSheet
    Inherits DALLEDEX.T4Screen2.frmCore

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If DALLEDEX.T4Screen2.Settings.SharedSettingsHost.HasInstance Then
                RemoveHandler DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
                RemoveHandler DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.ConfigurationChanged, AddressOf Me.SharedSettingsHost_ConfigurationChanged
            End If
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer "

    Friend WithEvents pnlToolstrip As System.Windows.Forms.Panel

    Friend WithEvents tsControls As DALLEDEX.T4Chart.Controls.ToolStripEx
    Friend WithEvents btnProperties As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents btnAdd As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents tsMain As DALLEDEX.T4Chart.Controls.ToolStripEx
    Friend WithEvents btnSortDTE As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents btnExpandAllToolstrips As DALLEDEX.APIPlus.ToolStripCheckButton
    Friend WithEvents btnCenterSheet As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents ddbViews As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents wsbNew As WindowSplitButton2
    Friend WithEvents btnContractWindowEntry As DALLEDEX.APIPlus.ToolStripCheckButton


    Friend WithEvents navSheets As MultiButton
    Friend WithEvents pnlSheets As System.Windows.Forms.Panel
    Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlToolstrip = New System.Windows.Forms.Panel()
        Me.tsControls = New DALLEDEX.T4Chart.Controls.ToolStripEx()
        Me.btnProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnAdd = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnExpandAllToolstrips = New DALLEDEX.APIPlus.ToolStripCheckButton()
        Me.btnSortDTE = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsMain = New DALLEDEX.T4Chart.Controls.ToolStripEx()
        Me.ddbViews = New System.Windows.Forms.ToolStripDropDownButton()
        Me.wsbNew = New DALLEDEX.T4Screen2.WindowSplitButton2()
        Me.btnContractWindowEntry = New DALLEDEX.APIPlus.ToolStripCheckButton()
        Me.btnCenterSheet = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.navSheets = New DALLEDEX.T4Screen2.MultiButton()
        Me.pnlSheets = New System.Windows.Forms.Panel()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.pnlToolstrip.SuspendLayout()
        Me.tsControls.SuspendLayout()
        Me.tsMain.SuspendLayout()
        Me.pnlSheets.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlToolstrip
        '
        Me.pnlToolstrip.Controls.Add(Me.tsControls)
        Me.pnlToolstrip.Controls.Add(Me.tsMain)
        Me.pnlToolstrip.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlToolstrip.Location = New System.Drawing.Point(0, 0)
        Me.pnlToolstrip.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlToolstrip.Name = "pnlToolstrip"
        Me.pnlToolstrip.Size = New System.Drawing.Size(687, 21)
        Me.pnlToolstrip.TabIndex = 6
        '
        'tsControls
        '
        Me.tsControls.AutoSize = False
        Me.tsControls.BackColor = System.Drawing.SystemColors.Control
        Me.tsControls.CanOverflow = False
        Me.tsControls.ClickThrough = True
        Me.tsControls.Dock = System.Windows.Forms.DockStyle.None
        Me.tsControls.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnProperties, Me.btnAdd, Me.btnExpandAllToolstrips, Me.btnSortDTE})
        Me.tsControls.Location = New System.Drawing.Point(0, 0)
        Me.tsControls.Name = "tsControls"
        Me.tsControls.Padding = New System.Windows.Forms.Padding(0)
        Me.tsControls.Size = New System.Drawing.Size(168, 21)
        Me.tsControls.TabIndex = 7
        '
        'btnProperties
        '
        Me.btnProperties.AutoToolTip = False
        Me.btnProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnProperties.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.btnProperties.Name = "btnProperties"
        Me.btnProperties.Size = New System.Drawing.Size(20, 20)
        Me.btnProperties.Text = "SettingToolStripButton"
        '
        'btnAdd
        '
        Me.btnAdd.AutoToolTip = False
        Me.btnAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAdd.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAdd.Margin = New System.Windows.Forms.Padding(4, 1, 0, 0)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(20, 20)
        Me.btnAdd.Text = "AddToolStripButton"
        '
        'btnExpandAllToolstrips
        '
        Me.btnExpandAllToolstrips.AutoToolTip = False
        Me.btnExpandAllToolstrips.CheckOnClick = True
        Me.btnExpandAllToolstrips.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnExpandAllToolstrips.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnExpandAllToolstrips.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnExpandAllToolstrips.Margin = New System.Windows.Forms.Padding(4, 1, 3, 0)
        Me.btnExpandAllToolstrips.Name = "btnExpandAllToolstrips"
        Me.btnExpandAllToolstrips.Size = New System.Drawing.Size(23, 20)
        Me.btnExpandAllToolstrips.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        '
        'btnSortDTE
        '
        Me.btnSortDTE.AutoToolTip = False
        Me.btnSortDTE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnSortDTE.Margin = New System.Windows.Forms.Padding(4, 1, 0, 0)
        Me.btnSortDTE.Name = "btnSortDTE"
        Me.btnSortDTE.Size = New System.Drawing.Size(51, 20)
        Me.btnSortDTE.Text = "Sort DTE"
        '
        'tsMain
        '
        Me.tsMain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tsMain.AutoSize = False
        Me.tsMain.CanOverflow = False
        Me.tsMain.ClickThrough = True
        Me.tsMain.Dock = System.Windows.Forms.DockStyle.None
        Me.tsMain.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsMain.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ddbViews, Me.wsbNew, Me.btnContractWindowEntry, Me.btnCenterSheet})
        Me.tsMain.Location = New System.Drawing.Point(546, 0)
        Me.tsMain.Name = "tsMain"
        Me.tsMain.Padding = New System.Windows.Forms.Padding(0)
        Me.tsMain.Size = New System.Drawing.Size(141, 21)
        Me.tsMain.TabIndex = 2
        '
        'ddbViews
        '
        Me.ddbViews.AutoToolTip = False
        Me.ddbViews.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ddbViews.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ddbViews.Margin = New System.Windows.Forms.Padding(0, 1, 4, 0)
        Me.ddbViews.Name = "ddbViews"
        Me.ddbViews.Size = New System.Drawing.Size(50, 20)
        Me.ddbViews.Text = "Views"
        '
        'wsbNew
        '
        Me.wsbNew.AllowSubMenus = False
        Me.wsbNew.DefaultWindowMenu = DALLEDEX.T4Screen2.T4ClientWindow.Undefined
        Me.wsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.wsbNew.DropDownImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.wsbNew.DropDownPadding = New System.Windows.Forms.Padding(0)
        Me.wsbNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.wsbNew.Margin = New System.Windows.Forms.Padding(0, 1, 4, 0)
        Me.wsbNew.Name = "wsbNew"
        Me.wsbNew.Size = New System.Drawing.Size(32, 20)
        Me.wsbNew.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        '
        'btnContractWindowEntry
        '
        Me.btnContractWindowEntry.CheckOnClick = True
        Me.btnContractWindowEntry.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnContractWindowEntry.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnContractWindowEntry.Margin = New System.Windows.Forms.Padding(2, 1, 4, 0)
        Me.btnContractWindowEntry.Name = "btnContractWindowEntry"
        Me.btnContractWindowEntry.Size = New System.Drawing.Size(23, 20)
        Me.btnContractWindowEntry.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        Me.btnContractWindowEntry.Text = "vb.net"
        '
        'btnCenterSheet
        '
        Me.btnCenterSheet.AutoToolTip = False
        Me.btnCenterSheet.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCenterSheet.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnCenterSheet.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCenterSheet.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.btnCenterSheet.Name = "btnCenterSheet"
        Me.btnCenterSheet.Size = New System.Drawing.Size(20, 20)
        Me.btnCenterSheet.Text = "CenterToolStripButton"
        '
        'navSheets
        '
        Me.navSheets.AutoScaleImage = False
        Me.navSheets.AutoScaleText = False
        Me.navSheets.BackColor = System.Drawing.SystemColors.ControlDark
        Me.navSheets.Border = False
        Me.navSheets.BorderColor = System.Drawing.Color.Gray
        Me.navSheets.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.navSheets.Location = New System.Drawing.Point(425, 37)
        Me.navSheets.MinimumSize = New System.Drawing.Size(5, 5)
        Me.navSheets.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.navSheets.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.navSheets.Name = "navSheets"
        Me.navSheets.Size = New System.Drawing.Size(36, 42)
        Me.navSheets.TabIndex = 7
        Me.navSheets.Text = "MultiButton1"
        Me.navSheets.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.navSheets.OverrideGlobalFlatStyle = True
        Me.navSheets.Visible = False
        '
        'pnlSheets
        '
        Me.pnlSheets.Controls.Add(Me.navSheets)
        Me.pnlSheets.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSheets.Location = New System.Drawing.Point(0, 21)
        Me.pnlSheets.Name = "pnlSheets"
        Me.pnlSheets.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.pnlSheets.Size = New System.Drawing.Size(687, 308)
        Me.pnlSheets.TabIndex = 8
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.ReshowDelay = 4000
        '
        'frmOptionSheet
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(687, 329)
        Me.Controls.Add(Me.pnlSheets)
        Me.Controls.Add(Me.pnlToolstrip)
        Me.CustomTitleBar = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmOptionSheet"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Options Sheet"
        Me.pnlToolstrip.ResumeLayout(False)
        Me.tsControls.ResumeLayout(False)
        Me.tsControls.PerformLayout()
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.pnlSheets.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class

End Namespace
