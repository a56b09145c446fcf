Namespace FillBook

    Partial Class frmFillBook
        Inherits frmCore

        ''' <summary>
        ''' Required designer variable.
        ''' </summary>
        Private components As System.ComponentModel.IContainer

        ''' <summary>
        ''' Clean up any resources being used.
        ''' </summary>
        ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend WithEvents obFillBookGrid As FillBookGrid

#Region "Windows Form Designer generated code"

        ''' <summary>
        ''' Required method for Designer support - do not modify
        ''' the contents of this method with the code editor.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.obFillBookGrid = New DALLEDEX.T4Screen2.FillBook.FillBookGrid()
            Me.SuspendLayout()
            '
            'obFillBookGrid
            '
            Me.obFillBookGrid.AccountSpecific = Nothing
            Me.obFillBookGrid.Dock = System.Windows.Forms.DockStyle.Fill
            Me.obFillBookGrid.FillView = DALLEDEX.T4Screen2.FillBook.FillBookGrid.FillViewType.FillsByPriceGrpByOrder
            Me.obFillBookGrid.GridCellBorder = System.Drawing.SystemColors.Control
            Me.obFillBookGrid.Location = New System.Drawing.Point(0, 0)
            Me.obFillBookGrid.Name = "obFillBookGrid"
            Me.obFillBookGrid.ShowSelectedAccount = True
            Me.obFillBookGrid.Size = New System.Drawing.Size(728, 148)
            Me.obFillBookGrid.TabIndex = 0
            '
            'frmFillBook
            '
            Me.CustomTitleBar = True
            Me.ClientSize = New System.Drawing.Size(728, 148)
            Me.Controls.Add(Me.obFillBookGrid)
            Me.Name = "frmFillBook"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Fills"
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class

End Namespace
