<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserAgreement
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmUserAgreement))
        wbUserAgreement = New Microsoft.Web.WebView2.WinForms.WebView2()
        lblAgreementHelpUrl = New LinkLabel()
        CType(wbUserAgreement, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' wbUserAgreement
        ' 
        wbUserAgreement.AllowExternalDrop = True
        wbUserAgreement.CreationProperties = Nothing
        wbUserAgreement.DefaultBackgroundColor = Color.White
        wbUserAgreement.Location = New Point(12, 12)
        wbUserAgreement.Name = "wbUserAgreement"
        wbUserAgreement.Size = New Size(949, 895)
        wbUserAgreement.TabIndex = 0
        wbUserAgreement.ZoomFactor = 1R
        ' 
        ' lblAgreementHelpUrl
        ' 
        lblAgreementHelpUrl.AutoSize = True
        lblAgreementHelpUrl.Location = New Point(12, 910)
        lblAgreementHelpUrl.Name = "lblAgreementHelpUrl"
        lblAgreementHelpUrl.Size = New Size(453, 25)
        lblAgreementHelpUrl.TabIndex = 2
        lblAgreementHelpUrl.TabStop = True
        lblAgreementHelpUrl.Text = "If the licensce agreement form is not loading, Click Here"
        lblAgreementHelpUrl.Visible = False
        ' 
        ' frmUserAgreement
        ' 
        AutoScaleDimensions = New SizeF(10F, 25F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(978, 944)
        Controls.Add(lblAgreementHelpUrl)
        Controls.Add(wbUserAgreement)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmUserAgreement"
        StartPosition = FormStartPosition.CenterScreen
        Text = "User Agreement Documents"
        CType(wbUserAgreement, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents wbUserAgreement As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents lblAgreementHelpUrl As LinkLabel
End Class
