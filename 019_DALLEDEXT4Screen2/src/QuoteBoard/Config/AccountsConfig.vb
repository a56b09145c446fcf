' Holds one setting, whether an alternate account may be chosen for order execution, and supplies
' the identity and category that the T4Grid IConfigurable interface asks for. The object name and
' category are fixed strings, and every property is reported as unfiltered and enabled.
Imports DALLEDEX.T4Grid.Configuration

Namespace QuoteBoard.Config
    <ConfigurableAttribute("Accounts Config", "Account Settings")>
    Public Class AccountsConfig
        Implements IConfigurable


        ''' <summary>
        ''' Generated once per instance, so each new AccountsConfig reports a different ObjectId;
        ''' nothing here saves or restores it.
        ''' </summary>
        Private mConfigId As System.Guid = Guid.NewGuid()

        ''' <summary>
        ''' The declared default of False matches the Boolean's initial value, so a new instance
        ''' already holds its default.
        ''' </summary>
        <PropertyConfigAttribute("Alternate Account", "Ability to set a specific account for order execution.")>
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property AlternateAccount As Boolean

#Region " IConfigurable Implementation "
        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "QuoteBoardConfig"
            End Get
        End Property
        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigId.ToString()
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Account"
            End Get
        End Property

        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function
#End Region


    End Class
End Namespace
