''' <summary>
''' A plain themed MDI parent window: windows shown with it as MdiParent open inside it (the
''' front-end's development hosts derive from it).
''' </summary>
Public Class frmMdi
    Inherits frmTheme

    Public Sub New()
        MyBase.New()
        IsMdiContainer = True
        Text = ""
        Size = New System.Drawing.Size(800, 600)
    End Sub
End Class
