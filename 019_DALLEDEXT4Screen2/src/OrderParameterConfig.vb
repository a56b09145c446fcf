Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' The order parameters a trading window offers on its toolbar (OrderParameterButtons) and in the
''' order parameter popup: which modifiers are ticked and which price type, OCO link and activation
''' are shown. Changes raise ConfigurationChanged, held back between BeginUpdates and EndUpdates.
''' </summary>
<Configurable("Order Parameters", "Order parameters of the trading window.")>
Public Class OrderParameterConfig
    Implements IConfigurable

    Public Event ConfigurationChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private mConfigId As Guid = Guid.NewGuid()
    Private mintUpdates As Integer = 0

    Private mblnGTC As Boolean = False
    Private mblnMaxShow As Boolean = False
    Private mblnTrailing As Boolean = False
    Private mblnAlerts As Boolean = False
    Private mePriceType As PriceType = PriceType.Limit
    Private mblnPriceType As Boolean = False
    Private meOrderLink As DALLEDEX.OrderLink = DALLEDEX.OrderLink.OCO
    Private mblnOrderLink As Boolean = False
    Private meActivation As ActivationCatagoryType = ActivationCatagoryType.Undefined
    Private mblnActivation As Boolean = False

    ''' <summary>The market the parameters are offered for; Nothing hides the toolbar's buttons.</summary>
    <Browsable(False)>
    Public Property Market As DALLEDEX.APIPlus.Market

    <PropertyConfig("Good Till Cancelled")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property GTCChecked As Boolean
        Get
            Return mblnGTC
        End Get
        Set(value As Boolean)
            mblnGTC = value : Changed()
        End Set
    End Property

    <PropertyConfig("Max Show")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property MaxShowChecked As Boolean
        Get
            Return mblnMaxShow
        End Get
        Set(value As Boolean)
            mblnMaxShow = value : Changed()
        End Set
    End Property

    <PropertyConfig("Trailing")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property TrailingChecked As Boolean
        Get
            Return mblnTrailing
        End Get
        Set(value As Boolean)
            mblnTrailing = value : Changed()
        End Set
    End Property

    <PropertyConfig("Alerts")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property AlertsChecked As Boolean
        Get
            Return mblnAlerts
        End Get
        Set(value As Boolean)
            mblnAlerts = value : Changed()
        End Set
    End Property

    <PropertyConfig("Price Type")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property PriceTypeDisplayed As PriceType
        Get
            Return mePriceType
        End Get
        Set(value As PriceType)
            mePriceType = value : Changed()
        End Set
    End Property

    <PropertyConfig("Price Type On")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property PriceTypeChecked As Boolean
        Get
            Return mblnPriceType
        End Get
        Set(value As Boolean)
            mblnPriceType = value : Changed()
        End Set
    End Property

    <PropertyConfig("Order Link")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property OrderLinkDisplayed As DALLEDEX.OrderLink
        Get
            Return meOrderLink
        End Get
        Set(value As DALLEDEX.OrderLink)
            meOrderLink = value : Changed()
        End Set
    End Property

    <PropertyConfig("Order Link On")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property OrderLinkChecked As Boolean
        Get
            Return mblnOrderLink
        End Get
        Set(value As Boolean)
            mblnOrderLink = value : Changed()
        End Set
    End Property

    <PropertyConfig("Activation")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property ActivationCatagory As ActivationCatagoryType
        Get
            Return meActivation
        End Get
        Set(value As ActivationCatagoryType)
            meActivation = value : Changed()
        End Set
    End Property

    <PropertyConfig("Activation On")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
    Public Property ActivationChecked As Boolean
        Get
            Return mblnActivation
        End Get
        Set(value As Boolean)
            mblnActivation = value : Changed()
        End Set
    End Property

    ''' <summary>Holds back ConfigurationChanged until the matching EndUpdates.</summary>
    Public Sub BeginUpdates()
        mintUpdates += 1
    End Sub

    Public Sub EndUpdates()
        If mintUpdates > 0 Then mintUpdates -= 1
    End Sub

    Public Sub RaiseConfigChanged()
        RaiseEvent ConfigurationChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub Changed()
        If mintUpdates = 0 Then RaiseConfigChanged()
    End Sub

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Order Parameters"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Order Parameters"
        End Get
    End Property
End Class
