' Holds one prompt preference, whether the off-market-order-as-limit confirmation is suppressed,
' and presents it to the configuration framework. FilterProperty returns True and IsEnabled
' returns False for every property name, whatever the editor asks about.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DALLEDEX.APIPlus
Imports T4.Core
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings.Config

    <ConfigurableAttribute("Prompt Settings")>
    Public Class PromptSettings
        Implements IConfigurable


#Region "Variables"

        Private mConfigID As String = Guid.NewGuid().ToString

#End Region

        ''' <summary>
        ''' Starts with suppression off, which matches the DefaultValue attribute on the property.
        ''' </summary>
        Sub New()

            SuppressPromptOffMarketOrderAsLimit = False

        End Sub

#Region "Properties"

        <PropertyConfig("Suppress Off Market Order As Limit Confirm", "")>
        <DefaultValue(False)>
        Public Property SuppressPromptOffMarketOrderAsLimit As Boolean

#End Region

#Region "Config"

        Public ReadOnly Property Category As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
            Get
                Return "Prompts"
            End Get
        End Property

        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
            Return True
        End Function

        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            Return False
        End Function

        Public ReadOnly Property ObjectId As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
            Get
                ' Returns the per-instance GUID created when the object is constructed.
                Return mConfigID.ToString
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
            Get
                Return "Prompts"
            End Get
        End Property

#End Region

    End Class

End Namespace
