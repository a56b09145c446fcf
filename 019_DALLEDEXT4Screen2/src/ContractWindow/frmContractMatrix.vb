' Defines a contract window that passes its startup parameters, contract window kind and
' add-contract icon to the base window, and recolours itself when the theme changes.
Imports DALLEDEX.APIPlus

Namespace ContractWindow
Public Class frmContractMatrix

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.Contract, IcoResource.AddContract)

        InitializeComponent()
        SuspendLayout()
        If GlobalCore IsNot Nothing Then

        End If
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' react to the theme changing
    ''' </summary>
    Public Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
        MyBase.OnThemeChanged(sender, e)

        ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        BackColor = Theme.Instance.Styles.FormDisplay.BackColor

        ' Passing True repaints the child controls as well, so they redraw with the new colours.
        Invalidate(True)
    End Sub
End Class

End Namespace
