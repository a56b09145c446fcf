''' <summary>
''' The hidden window whose message loop a form thread runs (Forms.FormThread): windows created
''' through it belong to that thread.
''' </summary>
Public Class frmInvoker
    Inherits Form

    Public Sub New()
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.None
        Size = New Size(1, 1)
        Opacity = 0
    End Sub

    ''' <summary>Never shown: the loop runs while the window stays invisible.</summary>
    Protected Overrides Sub SetVisibleCore(value As Boolean)
        If Not IsHandleCreated Then CreateHandle()
        MyBase.SetVisibleCore(False)
    End Sub
End Class
