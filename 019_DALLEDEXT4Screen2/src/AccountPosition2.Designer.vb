Partial Class AccountPosition2

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If moContractPosition IsNot Nothing Then moContractPosition.Dispose()
            moContractPosition = Nothing
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        DoubleBuffered = True
        Name = "AccountPosition2"
        Size = New Size(124, 76)
        ResumeLayout(False)
    End Sub

End Class
