Namespace OptionBoard2
    <Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Public Class OBSummary
        Inherits Control

        Private components As System.ComponentModel.IContainer

        <DebuggerNonUserCode()> _
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If (disposing AndAlso components IsNot Nothing) Then components.Dispose()
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        <DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
        End Sub

    End Class
End Namespace
