Imports DALLEDEX.T4Grid.Configuration

Namespace Properties
    ''' <summary>
    ''' The order parameter popup of the pad's parameter buttons (OrderParameterButtons): a
    ''' configuration editor over the one OrderParameterConfig the buttons share, so an edit here
    ''' shows on the buttons at once (through the config's ConfigurationChanged).
    ''' </summary>
    Public Class frmOrderParameterPopup
        Inherits frmThemePopup

        Friend WithEvents grdConfigEditor As ConfigEditor2

        Public Sub New(ByVal poConfig As OrderParameterConfig)
            MyBase.New()
            SuspendLayout()
            grdConfigEditor = New ConfigEditor2 With {.Dock = DockStyle.Fill, .Name = "grdConfigEditor"}
            Controls.Add(grdConfigEditor)
            Text = GetResourceString(GetType(frmOrderParameterPopup), "Order Parameters")
            Size = New Size(300, 320)
            ShowInTaskbar = False
            ResumeLayout(False)
            grdConfigEditor.InitEditor("", "", New Config.PropertyConfigHost(Nothing, Nothing, poConfig))
            ThemeController.ApplyThemeToGrid(grdConfigEditor.GridControl, 9.0F)
        End Sub

        ''' <summary>
        ''' How far the popup is moved from its anchor so that its editor, not its frame, lines up
        ''' under the buttons: back by the frame's left border.
        ''' </summary>
        Public Function GetDisplayOffset() As Point
            Return New Point(-(Width - ClientSize.Width) \ 2, 0)
        End Function

        Protected Overrides Sub OnThemeChanged(sender As Object, e As EventArgs)
            MyBase.OnThemeChanged(sender, e)
            If grdConfigEditor IsNot Nothing Then ThemeController.ApplyThemeToGrid(grdConfigEditor.GridControl, 9.0F)
        End Sub
    End Class
End Namespace
