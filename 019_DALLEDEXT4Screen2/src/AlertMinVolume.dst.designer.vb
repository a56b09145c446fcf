Partial Class AlertMinVolumeBar
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents numMV As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblMV As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMV = New System.Windows.Forms.Label()
        Me.numMV = New DALLEDEX.T4Screen2.NumPicker2()
        Me.SuspendLayout()
        '
        'lblMV
        '
        Me.lblMV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMV.Location = New System.Drawing.Point(0, 0)
        Me.lblMV.Name = "lblMV"
        Me.lblMV.Size = New System.Drawing.Size(28, 20)
        Me.lblMV.TabIndex = 27
        Me.lblMV.Text = "MV:"
        Me.lblMV.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'numMV
        '
        Me.numMV.BackColor = System.Drawing.SystemColors.Control
        Me.numMV.BackColorDynamic = System.Drawing.Color.Empty
        Me.numMV.BorderColor = System.Drawing.Color.Black
        Me.numMV.BorderWidth = 1
        Me.numMV.EnableDropDown = True
        Me.numMV.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numMV.ForeColor = System.Drawing.Color.Black
        Me.numMV.HighlightOnFocus = False
        Me.numMV.Location = New System.Drawing.Point(27, 0)
        Me.numMV.Market = Nothing
        Me.numMV.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numMV.Minimum = New Decimal(New Integer() {0, 0, 0, 65536})
        Me.numMV.Multiline = False
        Me.numMV.Name = "numMV"
        Me.numMV.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numMV.Padding = New System.Windows.Forms.Padding(1)
        Me.numMV.PadFixedSizeIndex = 0
        Me.numMV.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numMV.ReadOnly = False
        Me.numMV.Size = New System.Drawing.Size(83, 19)
        Me.numMV.TabIndex = 26
        Me.numMV.TabStop = False
        Me.numMV.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numMV.TextFieldWidth = 45
        Me.numMV.UnroundedPrice = False
        Me.numMV.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'AlertMinVolumeBar
        '
        Me.Controls.Add(Me.numMV)
        Me.Controls.Add(Me.lblMV)
        Me.Name = "AlertMinVolumeBar"
        Me.Size = New System.Drawing.Size(110, 20)
        Me.ResumeLayout(False)

    End Sub

End Class
