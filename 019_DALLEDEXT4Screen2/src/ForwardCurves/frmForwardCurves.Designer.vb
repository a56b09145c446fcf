Namespace ForwardCurves
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmForwardCurves
        Inherits DALLEDEX.T4Screen2.frmCore

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            SuspendLayout()
            '
            'frmForwardCurves
            '
            AutoScaleMode = AutoScaleMode.None
            ClientSize = New Size(520, 640)
            CustomTitleBar = True
            Name = "frmForwardCurves"
            Text = "Forward Curves"
            ResumeLayout(False)
        End Sub

    End Class
End Namespace
