' Holds the per-window account display switches (alternate-account picker, net position and its
' format, P&L variants, total buys and sells) as plain auto-properties. Their attributes give the
' configuration grid a label, a custom group, the Advanced user level and a default. Every
' initializer matches its DefaultValue attribute, so a fresh instance already holds the declared
' defaults. FilterProperty hides nothing and IsEnabled enables everything, so every property is
' shown and editable regardless of the others. The identity members return the fixed text
' "Account" and a Guid made once per instance.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace ContractWindow.Config
    <Configurable("Accounts Config", "User configurable settings.")>
    Public Class AccountsConfig
        Implements IConfigurable

        ''' <summary>
        ''' Each property in this class is marked Advanced, and each initializer equals its
        ''' DefaultValue attribute; change both together or a new instance will disagree with the
        ''' declared default.
        ''' </summary>
        <PropertyConfig("Alternate Account", "Displays a drop down allowing for the selection of a specfic account per contract window.", CustomGroup:="Accounts"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)>
        Public Property ShowAltAccount As Boolean = False

        'POSITION DETAILS
        <PropertyConfig("Net Position", CustomGroup:="Position Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(True)>
        Public Property ShowNet As Boolean = True

        <PropertyConfig("Net Position Format", CustomGroup:="Position Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(VolumeFormatType.T4)>
        Public Property NetFormat As VolumeFormatType = VolumeFormatType.T4

        'ACCOUNT DETAILS
        <PropertyConfig("P&L", CustomGroup:="Account Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)>
        Public Property ShowPL As Boolean = False

        <PropertyConfig("Realized P&L", CustomGroup:="Account Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)>
        Public Property ShowRPL As Boolean = False

        <PropertyConfig("Unrealized P&L", CustomGroup:="Account Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(True)>
        Public Property ShowUPL As Boolean = True

        'ORDER DETAILS
        <PropertyConfig("Total Buys", CustomGroup:="Order Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)>
        Public Property ShowTotalBuys As Boolean = False

        <PropertyConfig("Total Sells", CustomGroup:="Order Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)>
        Public Property ShowTotalSells As Boolean = False

        Public ReadOnly Property Category As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
            Get
                Return "Account"
            End Get
        End Property

        ''' <summary>
        ''' Generated once when the instance is created and never reassigned, so ObjectId stays
        ''' stable for this object but differs between instances, even two holding identical
        ''' settings.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid

        ''' <summary>
        ''' Returns False for every name, so no property is ever hidden.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            Return True
        End Function
        Public ReadOnly Property ObjectId As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property
        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Account"
            End Get
        End Property
    End Class
End Namespace
