Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Spreader

''' <summary>
''' The strategy definition editor: the definition's settings, its market generation and its legs
''' (each with its fixed market, in the spreader's market picker) in a configuration grid. The edits go
''' to a copy; OK checks it and hands it to the spreader (which replaces the strategy, or adds it),
''' Cancel leaves the strategy as it was.
''' </summary>
Public Class frmSpreadDefinition2
    Inherits frmTheme
    Implements IConfigHost

    Private ReadOnly moContext As ConfigContext = Spreader.CContext
    Private ReadOnly moDefinition As Defintion.SpreadDefinition
    Private ReadOnly moMarketCreation As MarketCreationParamWrapper
    Private moConfigGridController As ConfigurationGridController

    Friend WithEvents SettingsGrid As T4Grid.T4Grid
    Friend WithEvents ButtonPanel As Panel
    Friend WithEvents btnOK As BetterButton2
    Friend WithEvents btnCancel As BetterButton2

    ''' <param name="poDefinition">The strategy to edit (it is not changed until OK).</param>
    ''' <param name="pbNewStrategy">The strategy is being created: the title says so.</param>
    ''' <param name="pbReadOnly">Shown for reading only: there is no OK.</param>
    Public Sub New(ByVal poDefinition As Defintion.SpreadDefinition, ByVal pbNewStrategy As Boolean, ByVal pbReadOnly As Boolean)
        MyBase.New()
        moDefinition = poDefinition.Copy(poDefinition.SyntheticID)
        moMarketCreation = New MarketCreationParamWrapper(moDefinition)
        InitializeComponent()
        btnOK.Visible = Not pbReadOnly
        Text = String.Format("{0} - {1}", ResourceManager.GetResourceString(Me.GetType(), If(pbNewStrategy, "New Strategy", "Edit Strategy")), poDefinition.Description)
        moConfigGridController = New ConfigurationGridController(Me, SettingsGrid)
        If GlobalCore IsNot Nothing Then
            ThemeController.ApplyThemeToGrid(SettingsGrid)
            BackColor = Theme.Instance.Styles.FormDisplay.BackColor
        End If
    End Sub

    Private Sub InitializeComponent()
        SettingsGrid = New T4Grid.T4Grid()
        ButtonPanel = New Panel()
        btnOK = New BetterButton2()
        btnCancel = New BetterButton2()
        ButtonPanel.SuspendLayout()
        SuspendLayout()

        SettingsGrid.Dock = DockStyle.Fill
        SettingsGrid.Size = New Size(442, 374)
        SettingsGrid.Name = "SettingsGrid"
        SettingsGrid.TabIndex = 0

        btnOK.Location = New Point(140, 9)
        btnOK.Size = New Size(76, 27)
        btnOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
        btnOK.TabIndex = 1
        btnCancel.Location = New Point(226, 9)
        btnCancel.Size = New Size(76, 27)
        btnCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
        btnCancel.TabIndex = 2
        ButtonPanel.Controls.Add(btnOK)
        ButtonPanel.Controls.Add(btnCancel)
        ButtonPanel.Dock = DockStyle.Bottom
        ButtonPanel.Size = New Size(442, 46)

        ClientSize = New Size(442, 420)
        Controls.Add(SettingsGrid)
        Controls.Add(ButtonPanel)
        Name = "frmSpreadDefinition2"
        ShowInTaskbar = False
        ButtonPanel.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    ''' <summary>The edited copy (what OK saves).</summary>
    Public ReadOnly Property Definition As Defintion.SpreadDefinition
        Get
            Return moDefinition
        End Get
    End Property

    ''' <summary>
    ''' Saves the edited strategy: an invalid definition, or one the spreader refuses (working
    ''' orders), is reported and the editor stays open.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            Dim lsError As String = moDefinition.Validate
            If lsError = "" Then lsError = Spreader.AddUpdateSpread(moDefinition, True)
            If String.IsNullOrEmpty(lsError) Then
                DialogResult = DialogResult.OK
                Close()
            Else
                Dialogs.ConfirmSmall(Me, lsError, ResourceManager.GetResourceString(Me.GetType(), "Strategy Definition"), False, True, True, False, -1)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Public Event ConfigurationChanged(ByVal sender As Object, ByVal e As ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
        Get
            Return moContext
        End Get
    End Property

    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    Public Sub PostConfig(ByVal e As PostConfigArgs) Implements IConfigHost.PostConfig
    End Sub

    Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim loBuild = New ConfigBuilder(Me, ConfigContext)
        loBuild.AddComponent(moDefinition)
        loBuild.AddComponent(moMarketCreation)
        For Each loLeg As Defintion.SpreadLegDefinition In moDefinition.Legs
            loBuild.AddComponent(loLeg)
        Next
        Return loBuild
    End Function
End Class
