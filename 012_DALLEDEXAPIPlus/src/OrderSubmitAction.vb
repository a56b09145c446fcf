' Holds the settings for a new order before it is sent, adding order fields and routing-account
' fields to the host, account and market passed to the base OrderAction. Each setter compares the
' incoming value with the stored one. Only on a real change does it store the value and set
' mbChanged, so callers can assign freely and later test whether anything moved. Buy/sell and
' price-type changes also re-run DynamicLimitPriceCheck and then DynamicStopPriceCheck after the
' new value is stored. The read-only order-state properties return fixed values because no order
' exists yet, and the OrderCreated callback can be given at construction or later.
Option Explicit On
Imports System
Imports T4.Api

Public Class OrderSubmitAction
    Inherits OrderAction

    ''' <summary>
    ''' Enum-typed fields hold their type's zero value until a setter assigns them, while the string
    ''' fields start as empty strings rather than Nothing.
    ''' </summary>
    Private menBuySell As BuySell
    Private menPriceType As PriceType
    Private menTimeType As TimeType
    Private menOpenClose As OpenClose
    Private msTag As String = ""
    Private msTagRelationID As String = ""
    ''' <summary>
    ''' PrimaryUser reads True on a fresh action until it is explicitly set to False.
    ''' </summary>
    Private mbPrimaryUser As Boolean = True
    Private msRoutingAccountNumber As String = ""
    Private menRoutingAccountCTI As CTI
    Private menRoutingAccountOrigin As Origin
    Private menRoutingAccountCode As AccountCode
    Private msRoutingAccountMemberAllocation As String = ""
    Private msRoutingAccountTraderAllocation As String = ""
    Private msRoutingAccountCustomerReference As String = ""
    Private menRoutingAccountBillingFee As BillingFee
    Private msRoutingAccountOmnibusAccount As String = ""
    Private msRoutingUserExchangeLoginID As String = ""
    Private msRoutingUserExchangeLocation As String = ""

    ''' <summary>
    ''' Starts at zero and is exposed only through the read-only TotalFillVolume, which has no
    ''' setter in this class.
    ''' </summary>
    Private miTotalFillVolume As Int32 = 0
    Private mfnOrderCreated As Action(Of Order)          'callback occurs when order is submitted

    Public Overrides Property BuySell As BuySell
        Get
            Return menBuySell
        End Get
        Set
            ' Because of the inequality guard, assigning the current side again neither re-runs
            ' the price checks nor sets mbChanged.
            If menBuySell <> Value Then
                menBuySell = Value
                ' The checks run after the new side is stored, so they see the updated BuySell,
                ' and the limit check always runs before the stop check.
                DynamicLimitPriceCheck()
                DynamicStopPriceCheck()
                mbChanged = True
            End If
        End Set
    End Property
    Public Overrides Property PriceType As PriceType
        Get
            Return menPriceType
        End Get
        Set(ByVal Value As PriceType)
            ' Same pattern as BuySell; if either check throws, the new price type is already
            ' stored but mbChanged has not yet been set.
            If menPriceType <> Value Then
                menPriceType = Value
                DynamicLimitPriceCheck()
                DynamicStopPriceCheck()
                mbChanged = True
            End If
        End Set
    End Property
    Public Overrides Property TimeType As TimeType
        Get
            Return menTimeType
        End Get
        Set(ByVal value As TimeType)
            ' A time type change only marks the action changed; unlike BuySell and PriceType it
            ' does not re-run either price check.
            If menTimeType <> value Then
                menTimeType = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Overrides Property OpenClose As OpenClose
        Get
            Return menOpenClose
        End Get
        Set(ByVal Value As OpenClose)
            If menOpenClose <> Value Then
                menOpenClose = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Overrides Property Tag As String
        Get
            Return msTag
        End Get
        Set
            ' VB string comparison treats Nothing as equal to an empty string, so setting Tag to
            ' Nothing while it holds "" counts as no change and the field keeps "".
            If msTag <> Value Then
                msTag = Value
                mbChanged = True
            End If
        End Set
    End Property
    Public Overrides Property TagRelationID As String
        Get
            Return msTagRelationID
        End Get
        Set
            If msTagRelationID <> Value Then
                msTagRelationID = Value
                mbChanged = True
            End If
        End Set
    End Property
    Public Overrides Property PrimaryUser As Boolean
        Get
            Return mbPrimaryUser
        End Get
        Set(value As Boolean)
            If mbPrimaryUser <> value Then
                mbPrimaryUser = value
                mbChanged = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' These five state properties return constants, so a submit action always reports False, "" or
    ''' 0 for them no matter which settings were assigned.
    ''' </summary>
    Public Overrides ReadOnly Property IsWorking As Boolean
        Get
            'the purpose of this property is to determine if the order is working at the exchange
            'in the case of an order submit transaction, this information is meaningless.
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsHeld As Boolean
        Get
            'the purpose of this property is to determine if the order is "locally held" rather than an order created on the exchange.
            'in the case of an order submit transaction, this information is meaningless.
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property UniqueID As String
        Get
            'the purpose of this property is to get the UniqueID of the order.
            'in the case of an order submit transaction, this information is meaningless.
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property ExchangeOrderID As String
        Get
            'the purpose of this property is to get the ExchangeOrderID of the order.
            'in the case of an order submit transaction, this information is meaningless.
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property OrderLink As OrderLink
        Get
            'the purpose of this property is to get the OrderLink of the order.
            'in the case of an order submit transaction, this information is meaningless.
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other settable properties, this one has no change guard and never sets mbChanged,
    ''' so replacing the callback, including with Nothing, does not count as a modification.
    ''' </summary>
    Public Property OrderCreated As Action(Of Order)
        Get
            Return mfnOrderCreated
        End Get
        Set(value As Action(Of Order))
            mfnOrderCreated = value
        End Set
    End Property
    Public Overrides ReadOnly Property TotalFillVolume As Int32
        Get
            Return miTotalFillVolume
        End Get
    End Property

    ''' <summary>
    ''' The routing properties from here on are additions rather than overrides, follow the same
    ''' compare-then-set rule, and never re-run the price checks.
    ''' </summary>
    Public Property RoutingAccountNumber As String
        Get
            Return msRoutingAccountNumber
        End Get
        Set(value As String)
            If msRoutingAccountNumber <> value Then
                msRoutingAccountNumber = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountCTI As CTI
        Get
            Return menRoutingAccountCTI
        End Get
        Set(value As CTI)
            If menRoutingAccountCTI <> value Then
                menRoutingAccountCTI = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountOrigin As Origin
        Get
            Return menRoutingAccountOrigin
        End Get
        Set(value As Origin)
            If menRoutingAccountOrigin <> value Then
                menRoutingAccountOrigin = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountCode As DALLEDEX.Api.AccountCode
        Get
            Return menRoutingAccountCode
        End Get
        Set(value As DALLEDEX.Api.AccountCode)
            If menRoutingAccountCode <> value Then
                menRoutingAccountCode = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountMemberAllocation As String
        Get
            Return msRoutingAccountMemberAllocation
        End Get
        Set(value As String)
            If msRoutingAccountMemberAllocation <> value Then
                msRoutingAccountMemberAllocation = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountTraderAllocation As String
        Get
            Return msRoutingAccountTraderAllocation
        End Get
        Set(value As String)
            If msRoutingAccountTraderAllocation <> value Then
                msRoutingAccountTraderAllocation = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountCustomerReference As String
        Get
            Return msRoutingAccountCustomerReference
        End Get
        Set(value As String)
            If msRoutingAccountCustomerReference <> value Then
                msRoutingAccountCustomerReference = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountBillingFee As BillingFee
        Get
            Return menRoutingAccountBillingFee
        End Get
        Set(value As BillingFee)
            If menRoutingAccountBillingFee <> value Then
                menRoutingAccountBillingFee = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingAccountOmnibusAccount As String
        Get
            Return msRoutingAccountOmnibusAccount
        End Get
        Set(value As String)
            If msRoutingAccountOmnibusAccount <> value Then
                msRoutingAccountOmnibusAccount = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingUserExchangeLoginID As String
        Get
            Return msRoutingUserExchangeLoginID
        End Get
        Set(value As String)
            If msRoutingUserExchangeLoginID <> value Then
                msRoutingUserExchangeLoginID = value
                mbChanged = True
            End If
        End Set
    End Property
    Public Property RoutingUserExchangeLocation As String
        Get
            Return msRoutingUserExchangeLocation
        End Get
        Set(value As String)
            If msRoutingUserExchangeLocation <> value Then
                msRoutingUserExchangeLocation = value
                mbChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Leaves OrderCreated as Nothing; it can still be supplied later through the property.
    ''' </summary>
    Public Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market)
        MyBase.New(poHost, poAccount, poMarket)
    End Sub
    ''' <summary>
    ''' Behaves like the three-argument form and then stores poOrderCreated, so passing Nothing
    ''' gives the same result as the other constructor.
    ''' </summary>
    Public Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market, ByVal poOrderCreated As Action(Of Order))
        MyBase.New(poHost, poAccount, poMarket)
        mfnOrderCreated = poOrderCreated
    End Sub

End Class
