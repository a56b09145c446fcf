Imports DALLEDEX.APIPlus

Partial Class Ticker
    Inherits ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If moMarket IsNot Nothing Then
            Dim poMarket As Market = moMarket
            moMarket = Nothing
            poMarket.DepthSubscribe(DepthBuffer.NoSubscription, DepthLevels.BestOnly)
        End If

        moMarket = Nothing

        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents pnlOffset As System.Windows.Forms.Panel
    Friend WithEvents lblNet As System.Windows.Forms.Label
    Friend WithEvents lblLast As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlOffset = New System.Windows.Forms.Panel
        Me.lblNet = New System.Windows.Forms.Label
        Me.lblLast = New System.Windows.Forms.Label
        Me.lblDescription = New System.Windows.Forms.Label
        Me.pnlOffset.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlOffset
        '
        Me.pnlOffset.Controls.Add(Me.lblNet)
        Me.pnlOffset.Controls.Add(Me.lblLast)
        Me.pnlOffset.Controls.Add(Me.lblDescription)
        Me.pnlOffset.Location = New System.Drawing.Point(0, 0)
        Me.pnlOffset.Name = "pnlOffset"
        Me.pnlOffset.Size = New System.Drawing.Size(246, 72)
        Me.pnlOffset.TabIndex = 3
        '
        'lblNet
        '
        Me.lblNet.BackColor = System.Drawing.Color.Transparent
        Me.lblNet.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblNet.Location = New System.Drawing.Point(144, 0)
        Me.lblNet.Name = "lblNet"
        Me.lblNet.Size = New System.Drawing.Size(72, 72)
        Me.lblNet.TabIndex = 5
        Me.lblNet.Text = "Net"
        Me.lblNet.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLast
        '
        Me.lblLast.BackColor = System.Drawing.Color.Transparent
        Me.lblLast.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLast.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.lblLast.Location = New System.Drawing.Point(72, 0)
        Me.lblLast.Name = "lblLast"
        Me.lblLast.Size = New System.Drawing.Size(72, 72)
        Me.lblLast.TabIndex = 4
        Me.lblLast.Text = "Last"
        Me.lblLast.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDescription.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.lblDescription.Location = New System.Drawing.Point(0, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(72, 72)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Ticker
        '
        Me.Controls.Add(Me.pnlOffset)
        Me.DockPadding.Bottom = 2
        Me.DockPadding.Top = 2
        Me.Name = "Ticker"
        Me.Size = New System.Drawing.Size(304, 88)
        Me.pnlOffset.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
