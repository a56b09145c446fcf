Partial Class frmCore
	Inherits DALLEDEX.APIPlus.frmTheme

	Private components As System.ComponentModel.IContainer

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then

			If Me.components IsNot Nothing Then
				Me.components.Dispose()
			End If

			If GlobalCore IsNot Nothing Then
				RemoveHandler GlobalCore.Settings.SettingsChanged, AddressOf OnCoreSettingsChanged
				RemoveHandler GlobalCore.WindowInfoChanged, AddressOf OnWindowInfoChanged
			End If
		End If

		MyBase.Dispose(disposing)
	End Sub

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.SuspendLayout()
		'
		'frmCore
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(292, 273)
		Me.KeyPreview = True
		Me.Name = "frmCore"
		Me.Text = "FormCore"
		Me.ResumeLayout(False)

	End Sub

End Class
