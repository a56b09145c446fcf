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

    ''' <summary>
    ''' Only queued orders may be placed (the user has the queue-orders role but not the trading one):
    ''' activation and market-on-close are not offered.
    ''' </summary>
    <Browsable(False)>
    Public Property QueueOrdersOnly As Boolean

    ''' <summary>A checked market-on-close takes the order over, as a checked alert does.</summary>
    Private ReadOnly Property IsMarketOnClose As Boolean
        Get
            Return mblnActivation AndAlso meActivation = ActivationCatagoryType.MarketOnClose
        End Get
    End Property

    ''' <summary>A checked order type other than stop-limit allows no order link and no trailing.</summary>
    Private ReadOnly Property IsLinkableType As Boolean
        Get
            Return Not mblnPriceType OrElse mePriceType = PriceType.StopLimit OrElse mePriceType = PriceType.Market
        End Get
    End Property

    Private Function Supports(ByVal peOrderType As OrderType) As Boolean
        Return Market Is Nothing OrElse Market.IsOrderTypeSupported(peOrderType)
    End Function

    ''' <summary>The alert button is off only while a market-on-close is checked.</summary>
    Public Function IsAlertsToolButtonEnabled() As Boolean
        Return Not IsMarketOnClose
    End Function

    ''' <summary>Order types: not while an alert or a market-on-close is checked.</summary>
    Public Function IsOrderTypesToolButtonEnabled() As Boolean
        Return Not mblnAlerts AndAlso Not IsMarketOnClose
    End Function

    ''' <summary>Activation (held orders): not while an alert is checked (a market-on-close is one of its kinds).</summary>
    Public Function IsHeldToolButtonEnabled() As Boolean
        Return Not mblnAlerts
    End Function

    ''' <summary>Good till cancelled: where the market has it, not with an alert or a market-on-close.</summary>
    Public Function IsGTCToolButtonEnabled() As Boolean
        Return Not mblnAlerts AndAlso Not IsMarketOnClose AndAlso Supports(OrderType.GoodTillCanceled)
    End Function

    ''' <summary>Max show: where the market has it, not with an alert or a market-on-close.</summary>
    Public Function IsMaxShowToolButtonEnabled() As Boolean
        Return Not mblnAlerts AndAlso Not IsMarketOnClose AndAlso Supports(OrderType.MaximumShow)
    End Function

    ''' <summary>Order links: not with an alert, a market-on-close, a queued activation or a non-linkable order type.</summary>
    Public Function IsOCOToolButtonEnabled() As Boolean
        If mblnAlerts OrElse IsMarketOnClose OrElse Not IsLinkableType Then Return False
        Return Not (mblnActivation AndAlso meActivation = ActivationCatagoryType.Queued)
    End Function

    ''' <summary>Trailing: outright markets only (no VPT), not with an alert, a market-on-close, a checked OCO or a non-linkable order type.</summary>
    Public Function IsTrailingToolButtonEnabled() As Boolean
        If mblnAlerts OrElse IsMarketOnClose OrElse Not IsLinkableType Then Return False
        If mblnOrderLink AndAlso meOrderLink = DALLEDEX.OrderLink.OCO Then Return False
        Return Market Is Nothing OrElse Market.VPT Is Nothing
    End Function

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
