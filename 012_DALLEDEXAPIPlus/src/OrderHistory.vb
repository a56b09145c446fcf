''' <summary>
''' Declares the typed, read-only shape of one order record that subclasses must fill in, while the
''' base class holds the Host and Order it was built with. Each MustOverride property gives a raw
''' value, such as an enum or a Nullable(Of Price), not display text. The protected constructor
''' stores the host and order and then builds one OrderHistoryDisplay from the host and this
''' instance. Host, Order and Display return those stored objects. The three private fields are
''' assigned only in that constructor, so they stay the same for the object's lifetime.
''' </summary>
Public MustInherit Class OrderHistory

    'Inheritable API strongly typed - Should be equivalent to OrderFull
    Private moHost As Host
    Private moOrder As Order


    ''' <summary>
    ''' Subclasses must supply every property below, even when they have no data for it. Price
    ''' properties are Nullable(Of Price), so an absent price is Nothing rather than a zero value.
    ''' </summary>
    Public MustOverride ReadOnly Property ExchangeOrderID() As String
    Public MustOverride ReadOnly Property Time() As Date
    Public MustOverride ReadOnly Property TradeDate() As Date
    Public MustOverride ReadOnly Property UserID() As String
    Public MustOverride ReadOnly Property Username() As String
    Public MustOverride ReadOnly Property UserAddress() As String
    Public MustOverride ReadOnly Property TimeType() As TimeType
    Public MustOverride ReadOnly Property PriceType() As PriceType
    Public MustOverride ReadOnly Property CurrentVolume() As Integer
    Public MustOverride ReadOnly Property CurrentLimitPrice() As Price?
    Public MustOverride ReadOnly Property CurrentStopPrice() As Price?
    Public MustOverride ReadOnly Property NewVolume() As Integer
    Public MustOverride ReadOnly Property NewLimitPrice() As Price?
    Public MustOverride ReadOnly Property NewStopPrice() As Price?
    Public MustOverride ReadOnly Property ResponsePending() As ResponsePending
    Public MustOverride ReadOnly Property Status() As OrderStatus
    Public MustOverride ReadOnly Property StatusDetail() As String
    Public MustOverride ReadOnly Property Tag() As String
    Public MustOverride ReadOnly Property TotalFillVolume() As Integer
    Public MustOverride ReadOnly Property WorkingVolume() As Integer
    Public MustOverride ReadOnly Property ExchangeTime() As Date
    Public MustOverride ReadOnly Property Change() As OrderChange
    Public MustOverride ReadOnly Property ExchangeID() As String
    Public MustOverride ReadOnly Property ExchangeLoginID() As String
    Public MustOverride ReadOnly Property ExecutingLoginID() As String
    Public MustOverride ReadOnly Property SequenceOrder() As Integer
    Public MustOverride ReadOnly Property SessionID() As String
    Public MustOverride ReadOnly Property AppID() As String
    Public MustOverride ReadOnly Property AppName() As String
    Public MustOverride ReadOnly Property ExchangeSvr() As String
    Public MustOverride ReadOnly Property AccountSvr() As String
    Public MustOverride ReadOnly Property UserSvr() As String
    Public MustOverride ReadOnly Property Activation() As Activation
    Public MustOverride ReadOnly Property TrailPrice() As Price?
    Public MustOverride ReadOnly Property CurrentMaxShow() As Integer
    Public MustOverride ReadOnly Property NewMaxShow() As Integer
    Public MustOverride ReadOnly Property MaxVolume() As Integer
    Public MustOverride ReadOnly Property BuySell() As BuySell
    Public MustOverride ReadOnly Property OpenClose() As OpenClose
    Public MustOverride ReadOnly Property AccountNumber() As String
    Public MustOverride ReadOnly Property CTI() As CTI
    Public MustOverride ReadOnly Property Origin() As Origin
    Public MustOverride ReadOnly Property AccountCode() As AccountCode
    Public MustOverride ReadOnly Property MemberAllocation() As String
    Public MustOverride ReadOnly Property TraderAllocation() As String
    Public MustOverride ReadOnly Property CustomerReference() As String
    Public MustOverride ReadOnly Property TrailRevisionInterval() As Integer
    Public MustOverride ReadOnly Property TrailRevisionChange() As Integer
    Public MustOverride ReadOnly Property OrderLink() As OrderLink
    Public MustOverride ReadOnly Property OrdersLinked() As String
    Public MustOverride ReadOnly Property SubmitTime() As Date
    Public MustOverride ReadOnly Property BillingFee() As BillingFee
    Public MustOverride ReadOnly Property OmnibusAccount() As String
    Public MustOverride ReadOnly Property FirstExchangeTag() As String
    Public MustOverride ReadOnly Property LastExchangeTag() As String
    Public MustOverride ReadOnly Property ExecutingGroupID() As String
    Public MustOverride ReadOnly Property PrimaryUser() As PrimaryUserType
    Public MustOverride ReadOnly Property RoutingUserID() As String
    Public MustOverride ReadOnly Property RoutingUserName() As String
    Public MustOverride ReadOnly Property ExchangeLocation() As String
    Public MustOverride ReadOnly Property OrderSource() As OrderSource
    Public MustOverride ReadOnly Property OrderSourceMethod() As OrderSourceMethod
    Public MustOverride ReadOnly Property AppType() As ApplicationType
    Public MustOverride ReadOnly Property MasterType() As MasterType
    Public MustOverride ReadOnly Property TagClOrdId() As String
    Public MustOverride ReadOnly Property TagOrigClOrdId() As String
    Public MustOverride ReadOnly Property TagRelationID() As String
    Public MustOverride ReadOnly Property SMPID() As String
    Public MustOverride ReadOnly Property AuthorizedTraderID() As String
    Public MustOverride ReadOnly Property CustOrderHandlingInst() As CustOrderHandlingInstType
    Public MustOverride ReadOnly Property AvgPriceIndicator() As AvgPriceIndicatorType
    Public MustOverride ReadOnly Property AvgPriceGroupID() As String
    Public MustOverride ReadOnly Property ClearingTradePriceType() As ClearingTradePriceType
    ''' <summary>
    ''' Exposed as a Dictionary with no set key order; OrderDisplay.InstructionExtra sorts by key
    ''' before showing it.
    ''' </summary>
    Public MustOverride ReadOnly Property InstructionExtra() As Dictionary(Of String, String)
    Public MustOverride ReadOnly Property ATSRegulatoryID() As String

    'Host
    Public ReadOnly Property Host() As Host
        Get
            ' Same host object passed to the constructor and to the display object.
            Return moHost
        End Get
    End Property


    'Order Object
    Public ReadOnly Property Order() As Order
        Get
            Return moOrder
        End Get
    End Property

    'Order Display Object
    Private moDisplay As OrderHistoryDisplay
    Public ReadOnly Property Display() As OrderHistoryDisplay
        Get
            ' Created once in the constructor, so every read returns the same instance.
            Return moDisplay
        End Get
    End Property


    Protected Sub New(ByVal poHost As Host, ByVal poOrder As Order)
        moHost = poHost
        moOrder = poOrder
        ' Runs in the base constructor before any derived constructor body. The display object is
        ' therefore created while the subclass's own fields are still unset.
        moDisplay = New OrderHistoryDisplay(moHost, Me)
    End Sub


End Class
