<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MaxShowBar
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents numMX As NumPicker2
    Friend WithEvents lblMX As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMX = New System.Windows.Forms.Label()
        Me.numMX = New DALLEDEX.T4Screen2.NumPicker2()
        Me.SuspendLayout()
        '
        'lblMX
        '
        Me.lblMX.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMX.Location = New System.Drawing.Point(0, 0)
        Me.lblMX.Name = "lblMX"
        Me.lblMX.Size = New System.Drawing.Size(24, 18)
        Me.lblMX.TabIndex = 27
        Me.lblMX.Text = "MX:"
        Me.lblMX.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numMX
        '
        Me.numMX.BackColor = System.Drawing.SystemColors.Control
        Me.numMX.BorderWidth = 1
        Me.numMX.EnableDropDown = True
        Me.numMX.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numMX.Location = New System.Drawing.Point(27, 0)
        Me.numMX.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numMX.Minimum = New Decimal(New Integer() {0, 0, 0, 65536})
        Me.numMX.Multiline = False
        Me.numMX.Name = "numMX"
        Me.numMX.Pad = PadType.First_Tab_Values
        Me.numMX.Padding = New System.Windows.Forms.Padding(1)
        Me.numMX.PadFixedSizeIndex = 0
        Me.numMX.PadOrientation = PadOrientationType.Left
        Me.numMX.ReadOnly = False
        Me.numMX.Size = New System.Drawing.Size(83, 19)
        Me.numMX.TabIndex = 26
        Me.numMX.TabStop = False
        Me.numMX.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numMX.TextFieldWidth = 45
        Me.numMX.UnroundedPrice = False
        Me.numMX.Value = New Decimal(New Integer() {0, 0, 0, 65536})
        '
        'MaxShowBar
        '
        Me.Controls.Add(Me.numMX)
        Me.Controls.Add(Me.lblMX)
        Me.Name = "MaxShowBar"
        Me.Size = New System.Drawing.Size(110, 20)
        Me.ResumeLayout(False)

    End Sub

End Class
