' Exposes one order submission template to a T4Grid configuration editor. Init stores the template
' and raises ConfigurationChanged so listeners can reload. GetConfigurationParameters builds
' parameters from the template and from this host. When the editor calls PostConfig, it is
' forwarded to subscribers as TemplatePostConfig. The FilterProperty and IsEnabled members decide
' which properties are shown and editable.
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.T4Grid.Configuration

Namespace OrderTemplateManagement


    <T4Grid.Configuration.ConfigurableAttribute("Template Grid Controller")>
    Public Class TemplateConfigHost
        Implements IConfigHost, IConfigurable


#Region "Private Variables"
        Private moConfigEditor As ConfigEditor2
        Private moTemplate As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase
#End Region


#Region "Init"
        Public Sub New()


        End Sub

        ''' <summary>
        ''' Call this before GetConfigurationParameters is used; until then that method returns a
        ''' builder with no components. The change event tells listeners to rebuild their
        ''' parameters.
        ''' </summary>
        Public Sub Init(template As OrderSubmissionTemplateBase)
            moTemplate = template
            RaiseConfigChanged()
        End Sub

        Public ReadOnly Property Template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase
            Get
                Return moTemplate
            End Get
        End Property

#End Region


#Region "T4Grid Config Handling"

        Public Event ConfigurationChanged(sender As Object, e As ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged
        Public Event TemplatePostConfig(sender As Object, e As System.EventArgs)

        ''' <summary>
        ''' Hands back the context owned by the shared OrderTemplateManager instance, so every host
        ''' reports the same context.
        ''' </summary>
        Public Overridable ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
            Get
                Return OrderTemplateManager.Instance.ConfigContext
            End Get
        End Property
        Public Overridable Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
            ' The builder itself is returned as the parameter sequence, and it is created with the
            ' default context rather than the ConfigContext property.
            Dim oBuilder As New ConfigBuilder(Me, T4Grid.Configuration.ConfigContext.Default)

            If moTemplate IsNot Nothing Then
                Try
                    ' The template is added before the host. If adding fails, the error is traced
                    ' and the builder is still returned with whatever was added before the
                    ' failure.
                    oBuilder.AddComponent(moTemplate)
                    oBuilder.AddComponent(Me)

                Catch ex As Exception
                    Tracing.ErrorTrace("OrderTemplategridControllerBase::GetConfigurationParameters(), Error: {0}", ex)
                End Try
            End If

            Return oBuilder
        End Function

        Public Overridable Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
            ' The PostConfigArgs are not passed on; subscribers only learn that configuration
            ' finished.
            RaiseEvent TemplatePostConfig(Me, New System.EventArgs)

        End Sub

        Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
            ' Carries no change details, so listeners have to requery everything.
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        End Sub

#Region "IConfigurable"

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Template"
            End Get
        End Property

        ''' <summary>
        ''' filters some unwanted properties of the config window
        ''' </summary>
        ''' <param name="propertyname"></param>
        ''' <returns></returns>
        Public Overridable Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' Only a property named exactly "RefreshButton" is hidden; every other name is shown.
            If propertyname = "RefreshButton" Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Marks property grid entry as read only or modifyable
        ''' </summary>
        ''' <param name="propertyname"></param>
        ''' <returns></returns>
        Public Overridable Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            ' Every shown property can be edited.
            Return True
        End Function

#End Region

#End Region

#Region "IConfigHost"

        ''' <summary>
        ''' A new GUID per instance gives each host its own ObjectId for as long as it lives.
        ''' </summary>
        Private msConfigID As String = System.Guid.NewGuid.ToString

        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                ' Every instance reports the same fixed name, so only ObjectId tells hosts apart.
                Return "Refresh"
            End Get
        End Property


#End Region

    End Class

End Namespace
