Namespace OrderBook
Partial Class frmOrderBook
    Inherits frmCore

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents obOrderBookGrid As OrderBookGrid

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.obOrderBookGrid = New OrderBookGrid
        Me.SuspendLayout()
        '
        'obOrderBookGrid
        '
        Me.obOrderBookGrid.AccountSpecific = Nothing
        Me.obOrderBookGrid.BackColor = System.Drawing.SystemColors.Control
        Me.obOrderBookGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.obOrderBookGrid.ForeColor = System.Drawing.Color.Black
        Me.obOrderBookGrid.GridCellBorder = System.Drawing.SystemColors.Control
        Me.obOrderBookGrid.Location = New System.Drawing.Point(0, 0)
        Me.obOrderBookGrid.Name = "obOrderBookGrid"
        Me.obOrderBookGrid.OrderView = OrderBookGrid.OrderViewType.All
        Me.obOrderBookGrid.PositionSpecific = Nothing
        Me.obOrderBookGrid.ShowSelectedAccount = True
        Me.obOrderBookGrid.Size = New System.Drawing.Size(728, 148)
        Me.obOrderBookGrid.TabIndex = 0
        '
        'frmOrderBook
        '
        Me.ClientSize = New System.Drawing.Size(728, 148)
        Me.Controls.Add(Me.obOrderBookGrid)
        Me.CustomTitleBar = True
        Me.Name = "frmOrderBook"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Order Book"
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
End Namespace
