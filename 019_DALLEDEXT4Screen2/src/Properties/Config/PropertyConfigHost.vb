Imports DALLEDEX.T4Grid.Configuration

Namespace Properties.Config
    ''' <summary>
    ''' The configuration host of a window's properties popup: exposes the window's configurable
    ''' objects to the editor and, after an edit, runs the window's post-config step and redraws its grid.
    ''' </summary>
    Public Class PropertyConfigHost
        Implements IConfigHost

        Private ReadOnly moForm As frmCore
        Private ReadOnly moGrid As PerfGrid
        ''' <summary>
        ''' Optional step supplied by the window. It is Nothing when the shorter constructor is
        ''' used, and PostConfig then only redraws.
        ''' </summary>
        Private ReadOnly moPostConfig As Action(Of PostConfigArgs)
        Private ReadOnly moConfigurables() As IConfigurable

        Public Sub New(ByVal poForm As frmCore, ByVal poGrid As PerfGrid, ByVal ParamArray poConfigurables() As IConfigurable)
            ' Passes Nothing as the post-config action, so PostConfig for this host only
            ' invalidates the grid and the form.
            Me.New(poForm, poGrid, Nothing, poConfigurables)
        End Sub

        Public Sub New(ByVal poForm As frmCore, ByVal poGrid As PerfGrid, ByVal poPostConfig As Action(Of PostConfigArgs), ByVal ParamArray poConfigurables() As IConfigurable)
            moForm = poForm
            moGrid = poGrid
            moPostConfig = poPostConfig
            ' A caller that passes Nothing explicitly for the ParamArray gets an empty array here,
            ' so GetConfigurationParameters can loop without a null check.
            moConfigurables = If(poConfigurables, New IConfigurable() {})
        End Sub

        Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
            Get
                ' Every host uses the shared default context, and GetConfigurationParameters
                ' creates its builder with the same one.
                Return ConfigContext.Default
            End Get
        End Property

        Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

        Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
            ' The builder collects the parameters of each non-null configurable in array order and
            ' is returned itself as the parameter sequence.
            Dim loBuilder As New ConfigBuilder(Me, ConfigContext)
            For Each loConfigurable As IConfigurable In moConfigurables
                If loConfigurable IsNot Nothing Then loBuilder.AddComponent(loConfigurable)
            Next
            Return loBuilder
        End Function

        Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
            ' The window's own step runs first, so the grid and form redraw with whatever it
            ' changed. Invalidate(True) also invalidates their child controls.
            If moPostConfig IsNot Nothing Then moPostConfig(e)
            If moGrid IsNot Nothing Then moGrid.Invalidate(True)
            If moForm IsNot Nothing Then moForm.Invalidate(True)
        End Sub

        Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
            ' Raised only when a caller invokes this method. The sender is the host, and the
            ' arguments carry no data.
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        End Sub
    End Class
End Namespace
