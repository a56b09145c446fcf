Namespace Automation
''' <summary>
''' An empty form. Only the designer layout is initialized.
''' </summary>
Friend Class frmTaskList

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
End Class
End Namespace
