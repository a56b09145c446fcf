#Region "Imports..."
Imports System.Xml
Imports T4.T4Integration
Imports DALLEDEX.T4Screen2.Settings
#End Region

Namespace News
    Friend Class frmNews
        Public Sub New()
            MyBase.New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub
        Public Sub New(poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.News, IcoResource.Windows_News_Icon)
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'Assign the Text property for the screen and all panels
            InitializeScreenText()
        End Sub

#Region "Form Overrides"
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Me.SuspendLayout()
            ' The grid stays hidden while settings load, and is shown again even when loading
            ' fails.
            Me.moNewsGrid.Visible = False
            ' A load error is only traced, so the window still opens with the grid's default
            ' settings.
            Try
                LoadSettings(Me.StartupParams.Settings)

            Catch ex As Exception
                Trace.WriteLine("frmNews::Display Error: " & ex.ToString, "Error")
            End Try
            Me.moNewsGrid.Visible = True
            Me.ResumeLayout(False)

            'Tell Global Variables to update the current window update form loaded
            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub
        Private Sub frmNews_Resize(sender As Object, e As EventArgs) Handles Me.Resize
            Try
                Me.moNewsGrid.SetBounds(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
            Catch

            End Try
        End Sub
#End Region
        ''' <summary>
        ''' The grid's view description replaces the resource title set in the constructor each time
        ''' the grid raises it.
        ''' </summary>
        Private Sub moNewsGrid_ViewDescription(pstrDescription As String) Handles moNewsGrid.ViewDescription
            Me.Text = pstrDescription
        End Sub

        Public Overrides Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False)
            'Save the base class information first
            MyBase.SaveSettings(poNode, pblnMinimum)
            ' With no node only the base class saves. The grid is always asked for full settings,
            ' never the minimum form.
            If poNode IsNot Nothing Then
                'Save the setting information for each panel
                Me.moNewsGrid.SaveSettings(poNode, False)
            End If
        End Sub
        Public Overrides Sub LoadSettings(Optional poNode As XmlNode = Nothing)
            'Call the base class first
            MyBase.LoadSettings(poNode)

            'Setup the window settings first
            Me.OnCoreSettingsChanged(DefaultSettings.SettingType.Display)
            ' The grid loads after the display settings so its saved layout is applied on top of
            ' them.
            Me.moNewsGrid.LoadSettings(poNode)
        End Sub

        Protected Sub InitializeScreenText()
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "News")
        End Sub
    End Class
End Namespace
