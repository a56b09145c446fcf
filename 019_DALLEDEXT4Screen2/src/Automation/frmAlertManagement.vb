' Hosts a task list grid inside the core window framework and keeps the grid's layout in the
' window's XML settings. Settings are restored from the startup parameters on load and written
' back on save, the window repaints when display settings change, and the title follows the grid's
' current view.
Namespace Automation
Public Class frmAlertManagement
    Inherits frmCore

#Region "Plugin Stuff"
    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.AlertManager, IcoResource.AutomationTask)

        ' This call is required by the designer.
        InitializeComponent()

        ' Lets the form see key events before the focused control does.
        KeyPreview = True
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        Try
            ' Failures are only traced, so the form still opens and registers below.
            LoadSettings(StartupParams.Settings)
        Catch ex As System.Exception
            Tracing.ErrorTrace("frmTaskList.OnLoad(), Error: {0}", ex)
        End Try

        If Not GlobalCore Is Nothing Then GlobalCore.Forms.FormLoaded(Me)
    End Sub

    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        MyBase.OnActivated(e)

    End Sub

    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)
        Try
            If Not poNode Is Nothing Then
                ' The base settings are saved first; the grid adds its own only when a node
                ' exists.
                TaskListGrid1.SaveSettings(poNode, False)
            End If
        Catch ex As System.Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Public Overrides Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)
        Try
            TaskListGrid1.LoadSettings(poNode)
        Catch ex As System.Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As T4Screen2.Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)

        ' SettingType is tested as flags, so a combined change that includes Display still
        ' repaints.
        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Display) = T4Screen2.Settings.DefaultSettings.SettingType.Display Then
            ' Passing True also invalidates child controls, including the grid.
            Invalidate(True)
        End If
    End Sub

    Private Sub TaskListGrid1_ViewDescriptionChanged(psDescription As String) Handles TaskListGrid1.ViewDescriptionChanged
        Text = psDescription
    End Sub
End Class
End Namespace
