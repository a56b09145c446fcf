Imports DALLEDEX.T4Grid.Configuration

Namespace Properties
    ''' <summary>
    ''' The properties popup of a window or control: a configuration editor over the settings the
    ''' given hosts expose. Edits apply as they are made; the popup closes when it loses the focus.
    ''' </summary>
    Public Class frmGeneralProperties
        Inherits frmThemePopup

        Friend WithEvents grdConfigEditor As ConfigEditor2

        Public Sub New(ByVal ParamArray poConfigHosts() As IConfigHost)
            MyBase.New()
            SuspendLayout()
            grdConfigEditor = New ConfigEditor2 With {.Dock = DockStyle.Fill, .Name = "grdConfigEditor"}
            Controls.Add(grdConfigEditor)
            Text = GetResourceString(GetType(frmGeneralProperties), "Properties")
            Size = New Size(420, 480)
            ShowInTaskbar = False
            ResumeLayout(False)
            grdConfigEditor.InitEditor("", "", poConfigHosts)
            ThemeController.ApplyThemeToGrid(grdConfigEditor.GridControl, 9.0F)
        End Sub

        Protected Overrides Sub OnThemeChanged(sender As Object, e As EventArgs)
            MyBase.OnThemeChanged(sender, e)
            If grdConfigEditor IsNot Nothing Then ThemeController.ApplyThemeToGrid(grdConfigEditor.GridControl, 9.0F)
        End Sub
    End Class
End Namespace
