Imports DALLEDEX.T4Grid.Configuration

Namespace QuoteBoard
    ''' <summary>
    ''' The quote board as the host of its settings in the properties popup: display, columns,
    ''' keyboard ticket, accounts and window-info sharing.
    ''' </summary>
    Partial Public Class QuoteBoardGrid

        Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
            Get
                If moContext Is Nothing Then moContext = New ConfigContext
                Return moContext
            End Get
        End Property

        Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
            Dim loBuilder As New ConfigBuilder(Me, ConfigContext)
            Try
                For Each loConfig As IConfigurable In New IConfigurable() {moDisplayConfig, moColumnConfig, moKeyboardTicketConfig, moQuoteboardConfig, moWindowInfoShareConfig}
                    loBuilder.AddComponent(loConfig)
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return loBuilder
        End Function

        Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        End Sub

        ''' <summary>An edit in the popup: the board redraws with it and tells its listeners.</summary>
        Public Sub PostConfig(ByVal e As PostConfigArgs) Implements IConfigHost.PostConfig
            Try
                pgMarkets.Invalidate()
                ApplyAccountsConfig()
                RaiseConfigChanged()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class
End Namespace
