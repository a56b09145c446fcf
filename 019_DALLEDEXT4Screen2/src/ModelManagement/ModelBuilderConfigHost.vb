Imports DALLEDEX.T4Grid.Configuration

Namespace ModelManagement

    ''' <summary>
    ''' The config host of one of the model builder's editors: its parameters are those of the
    ''' objects the builder currently gives it, built in its own context (whose member filter
    ''' decides what shows); edits are passed back to the builder.
    ''' </summary>
    Friend Class ModelBuilderConfigHost
        Implements IConfigHost

        Private ReadOnly moContext As ConfigContext
        Private ReadOnly moGetComponents As Func(Of IEnumerable(Of Object))
        Private ReadOnly moPostConfig As Action(Of PostConfigArgs)

        Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

        Public Sub New(ByVal context As ConfigContext, ByVal getcomponents As Func(Of IEnumerable(Of Object)), ByVal postconfig As Action(Of PostConfigArgs))
            moContext = context
            moGetComponents = getcomponents
            moPostConfig = postconfig
        End Sub

        Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
            Get
                Return moContext
            End Get
        End Property

        Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
            Dim loBuilder As New ConfigBuilder(Me, moContext)
            Try
                For Each loComponent In moGetComponents()
                    If loComponent IsNot Nothing Then loBuilder.AddComponent(loComponent)
                Next
            Catch ex As Exception
                Tracing.ErrorTrace("ModelBuilderConfigHost.GetConfigurationParameters(), Error: {0}", ex)
            End Try
            Return loBuilder
        End Function

        Public Sub PostConfig(ByVal e As PostConfigArgs) Implements IConfigHost.PostConfig
            If moPostConfig IsNot Nothing Then moPostConfig(e)
        End Sub

        Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        End Sub

    End Class

End Namespace
