' A tool strip button that mirrors a WindowInfoShareConfig. SetWindowInfoShareConfig stores the
' config and copies its color, shape and enabled state onto the button. The config's Changed event
' re-copies any of those values that differ. A click opens a general properties popup beside the
' button, with this object as its only config host, and GetConfigurationParameters builds the
' editable parameters from the stored config. Change events arrive only after
' SetWindowInfoShareConfig has assigned the WithEvents field.
Option Strict On
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus.WindowInfoShare

Public Class ToolStripWindowInfoShareButton
    Inherits DALLEDEX.APIPlus.ToolStripBetterButton
    Implements DALLEDEX.T4Grid.Configuration.IConfigHost

    Private moConfigContext As New ConfigContext

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new config unhooks the Handles method from the
    ''' old one and hooks it to the new one.
    ''' </summary>
    Private WithEvents moWindowInfoShareConfig As WindowInfoShareConfig

    Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    Public ReadOnly Property ConfigContext() As ConfigContext Implements IConfigHost.ConfigContext
        Get
            ' WindowShapeFilter is attached before the shared context is handed out, so the
            ' ConfigBuilder in GetConfigurationParameters works with the filter in place.
            moConfigContext.AddMemberFilter(AddressOf WindowInfoShareConfig.WindowShapeFilter)
            Return moConfigContext
        End Get
    End Property

    Sub SetWindowInfoShareConfig(config As WindowInfoShareConfig)
        ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Window Share Group")
        moWindowInfoShareConfig = config
        ' A Nothing config leaves the button's color, shape and visibility as they were, and only
        ' the tooltip is refreshed.
        If moWindowInfoShareConfig IsNot Nothing Then
            ForeColorThemeOverride = moWindowInfoShareConfig.Color
            SpecialButtonType = moWindowInfoShareConfig.Shape
            Available = moWindowInfoShareConfig.Enabled
        End If
    End Sub

    Private Sub moWindowInfoShareConfig_Changed(sender As Object, e As EventArgs) Handles moWindowInfoShareConfig.Changed
        ' Each value is compared first so that only properties that actually differ are assigned.
        If Not ForeColorThemeOverride.Equals(moWindowInfoShareConfig.Color) Then
            ForeColorThemeOverride = moWindowInfoShareConfig.Color
        End If
        If Not SpecialButtonType.Equals(moWindowInfoShareConfig.Shape) Then
            SpecialButtonType = moWindowInfoShareConfig.Shape
        End If
        If Not Available.Equals(moWindowInfoShareConfig.Enabled) Then
            Available = moWindowInfoShareConfig.Enabled
        End If
    End Sub
    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        Dim oForm As DALLEDEX.T4Screen2.Properties.frmGeneralProperties
        Try
            oForm = New DALLEDEX.T4Screen2.Properties.frmGeneralProperties(New IConfigHost() {Me})
            oForm.grdConfigEditor.GridControl.GroupCollapseMode = GroupCollapseMode.Partial
            ' Bounds are relative to the parent strip, so the location is converted to screen
            ' coordinates to anchor the popup beside the button.
            Dim sourceRectangle As New Rectangle(Parent.PointToScreen(Bounds.Location), Size)
            Dim screenPoint As Point = DALLEDEX.APIPlus.Util.GetPopupDesktopLocation(sourceRectangle, oForm)

            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(Parent.FindForm(), oForm, screenPoint)
        Catch ex As Exception
            ' Failures while building or showing the popup are traced at error level and not
            ' rethrown.
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim oBuilder As New ConfigBuilder(Me, ConfigContext)
        oBuilder.AddComponent(moWindowInfoShareConfig)
        ' The builder itself is returned as the parameter sequence.
        Return oBuilder
    End Function

    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged

    End Sub

    Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig

    End Sub

End Class
