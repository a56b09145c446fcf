Imports System.ComponentModel

Namespace News
    Partial Friend Class frmIndicatorCalendar
        Inherits frmCore

        'Form overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub
        'Required by the Windows Form Designer
        Private components As IContainer

        Friend WithEvents moNewsGrid As IndicatorCalendarGrid
        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.
        'Do not modify it using the code editor.
        <DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.moNewsGrid = New IndicatorCalendarGrid
            Me.SuspendLayout()
            '
            'moNewsGrid
            '
            Me.moNewsGrid.Dock = System.Windows.Forms.DockStyle.Fill
            Me.moNewsGrid.Location = New System.Drawing.Point(0, 0)
            Me.moNewsGrid.Name = "moNewsGrid"
            Me.moNewsGrid.Size = New System.Drawing.Size(728, 172)
            Me.moNewsGrid.TabIndex = 0

            '
            'frmIndicatorCalendar
            '
            Me.ClientSize = New System.Drawing.Size(728, 172)
            Me.Controls.Add(Me.moNewsGrid)
            Me.CustomTitleBar = True
            Me.Name = "frmIndicatorCalendar"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "News - Indicators"
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
