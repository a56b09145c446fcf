Partial Class AlertAutoResetDistanceBar
    Inherits ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DeregisterContractPositionEvents()
            If Not moContractPosition Is Nothing Then
                moContractPosition.Dispose()
            End If
            moContractPosition = Nothing
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents numDist As NumPicker2

    Friend WithEvents lblDist As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.numDist = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblDist = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'numDist
        '
        Me.numDist.BackColor = System.Drawing.SystemColors.Control
        Me.numDist.BackColorDynamic = System.Drawing.Color.Empty
        Me.numDist.BorderColor = System.Drawing.Color.Black
        Me.numDist.BorderWidth = 1
        Me.numDist.EnableDropDown = False
        Me.numDist.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numDist.ForeColor = System.Drawing.Color.Black
        Me.numDist.HighlightOnFocus = False
        Me.numDist.Location = New System.Drawing.Point(27, 0)
        Me.numDist.Market = Nothing
        Me.numDist.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numDist.Minimum = New Decimal(New Integer() {999, 0, 0, -2147483648})
        Me.numDist.Multiline = False
        Me.numDist.Name = "numDist"
        Me.numDist.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numDist.Padding = New System.Windows.Forms.Padding(1)
        Me.numDist.PadFixedSizeIndex = 0
        Me.numDist.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numDist.ReadOnly = True
        Me.numDist.Size = New System.Drawing.Size(50, 19)
        Me.numDist.TabIndex = 14
        Me.numDist.TabStop = False
        Me.numDist.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numDist.TextFieldWidth = 30
        Me.numDist.UnroundedPrice = False
        Me.numDist.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblDist
        '
        Me.lblDist.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDist.Location = New System.Drawing.Point(0, 0)
        Me.lblDist.Name = "lblDist"
        Me.lblDist.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDist.Size = New System.Drawing.Size(26, 20)
        Me.lblDist.TabIndex = 18
        Me.lblDist.Text = "R:"
        Me.lblDist.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'AlertAutoResetDistanceBar
        '
        Me.Controls.Add(Me.numDist)
        Me.Controls.Add(Me.lblDist)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "AlertAutoResetDistanceBar"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(78, 24)
        Me.ResumeLayout(False)

    End Sub
End Class
