Imports System.ComponentModel
Imports System.Configuration.ConfigurationManager
Imports System.Xml
Imports DALLEDEX.APIPlus
''' <summary>
''' Window-manager screen whose layout is held by the DW grid and saved or restored with the
''' window's settings.
''' </summary>
Friend Class frmWindowManagement

    Private mstrGUID As String

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.WindowManagement, IcoResource.WindowsIcon)

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        Me.SuspendLayout()
        Me.DW.Visible = False
        'populate controls
        Try
            'load settings
            LoadSettings(Me.StartupParams.Settings)

        Catch oEx As Exception
            Trace.WriteLine("frmDefaultWindows::Display Error: " & oEx.ToString(), "Error")
        End Try

        'motif issue where the form doesn't display until it is resized
        Me.DW.Visible = True
        Me.ResumeLayout(False)

        ' Registered with the form list only after its settings have loaded. It is skipped when
        ' GlobalCore is Nothing.
        If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
    End Sub

    Private Sub frmWindowManagement_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Me.Refresh()
    End Sub

#Region "Public Methods"
    Public Overrides Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False)

        'call base class
        MyBase.SaveSettings(poNode, pblnMinimum)

        'add exception handling
        Try
            ' The base settings are already written. With no node, the grid's settings are not
            ' saved.
            If poNode IsNot Nothing Then Me.DW.SaveSettings(poNode, False)

        Catch oEx As Exception
            modTrace.TraceException(TraceLevel.Error, oEx, "", "")
        End Try

    End Sub

    Public Overrides Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing)

        'call base class
        MyBase.LoadSettings(poNode)

        'add exception handling
        Try
            ' poNode can be Nothing here and is passed to the grid as is.
            Me.DW.LoadSettings(poNode)

        Catch oEx As Exception
            modTrace.TraceException(TraceLevel.Error, oEx, "", "")
        End Try

    End Sub
#End Region

End Class
