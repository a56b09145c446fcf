''' <summary>
''' OrderHistory backed by a server MsgOrderHistoryItem2. Every property reads the message on each
''' call, with no fields copied out.
''' </summary>
Public Class OrderHistoryReal
  Inherits OrderHistory

  ''' <summary>
  ''' The only state this class holds. It is set once in the constructor and never replaced, so
  ''' every getter reads the same message object at the moment it is called.
  ''' </summary>
  Private moHistory As DALLEDEX.Messages.MsgOrderHistoryItem2

  Public Overrides ReadOnly Property AccountSvr() As String
    Get
      ' Most getters return the matching message member unchanged. Only Activation, the four limit
      ' and stop price getters and TrailPrice apply rules of their own.
      Return moHistory.AccountSvr
    End Get
  End Property

  Public Overrides ReadOnly Property Activation As Activation
    Get
      ' A new Activation is built on every read, using the order's market. Two reads never return
      ' the same instance.
      Return New Activation(Order.Market, moHistory.ActivationType, moHistory.ActivationDetails, moHistory.ActivationValue)
    End Get
  End Property

  Public Overrides ReadOnly Property AppID() As String
    Get
      Return moHistory.AppID
    End Get
  End Property

  Public Overrides ReadOnly Property AppName() As String
    Get
      Return moHistory.AppName
    End Get
  End Property

  Public Overrides ReadOnly Property Change() As OrderChange
    Get
      ' The change kind comes straight from the message. No getter here checks it against the
      ' price, volume or status values.
      Return moHistory.Change
    End Get
  End Property

  Public Overrides ReadOnly Property CurrentLimitPrice() As Nullable(Of Price)
    Get
      ' The limit price is exposed only when the price type uses one. Otherwise the result is
      ' empty even if the message holds a value. NewLimitPrice uses the same test.
      If DALLEDEX.APIPlus.Order.HasLimitPrice(PriceType) Then
        ' The message value is returned unchanged once the gate passes. The gate reads this
        ' object's PriceType, which is the history item's price type, not the owning order's
        ' current one.
        Return moHistory.CurrentLimitPrice
      End If
      ' A parameterless New Nullable(Of Price) has HasValue False. For example, if the price type
      ' fails HasLimitPrice, a caller sees no value even when the message carries a nonzero limit.
      Return New Nullable(Of Price)
    End Get
  End Property

  Public Overrides ReadOnly Property CurrentStopPrice() As System.Nullable(Of Price)
    Get
      ' Same rule for stop prices, tested against HasStopPrice. NewStopPrice follows it too.
      If DALLEDEX.APIPlus.Order.HasStopPrice(PriceType) Then
        ' Limit and stop are gated separately. A price type can expose one, both or neither, and
        ' each getter asks only its own helper.
        Return moHistory.CurrentStopPrice
      End If
      Return New Nullable(Of Price)
    End Get
  End Property

  Public Overrides ReadOnly Property CurrentVolume() As Integer
    Get
      ' Volumes are not gated by PriceType. CurrentVolume is returned even when the price getters
      ' above come back empty.
      Return moHistory.CurrentVolume
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeID() As String
    Get
      Return moHistory.ExchangeID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeLoginID() As String
    Get
      Return moHistory.ExchangeLoginID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeOrderID() As String
    Get
      Return moHistory.ExchangeOrderID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTime() As Date
    Get
      ' Date values such as this one, Time, TradeDate and SubmitTime are passed through with no
      ' conversion or adjustment here.
      Return moHistory.ExchangeTime
    End Get
  End Property

  Public Overrides ReadOnly Property ExecutingLoginID() As String
    Get
      Return moHistory.ExecutingLoginID
    End Get
  End Property

  Public Overrides ReadOnly Property NewLimitPrice() As System.Nullable(Of Price)
    Get
      ' Because PriceType is read on each call, NewLimitPrice and CurrentLimitPrice always agree
      ' on whether a limit is shown.
      If DALLEDEX.APIPlus.Order.HasLimitPrice(PriceType) Then
        Return moHistory.NewLimitPrice
      End If
      Return New Nullable(Of Price)
    End Get
  End Property

  Public Overrides ReadOnly Property NewStopPrice() As System.Nullable(Of Price)
    Get
      If DALLEDEX.APIPlus.Order.HasStopPrice(PriceType) Then
        Return moHistory.NewStopPrice
      End If
      Return New Nullable(Of Price)
    End Get
  End Property

  Public Overrides ReadOnly Property NewVolume() As Integer
    Get
      ' Like CurrentVolume, NewVolume has no price-type gate and no check against the current
      ' value.
      Return moHistory.NewVolume
    End Get
  End Property

  Public Overrides ReadOnly Property PriceType() As DALLEDEX.PriceType
    Get
      ' The four limit and stop getters read this value to decide whether to expose their prices.
      ' Any change to how it is derived changes what they return.
      Return moHistory.PriceType
    End Get
  End Property

  Public Overrides ReadOnly Property ResponsePending() As ResponsePending
    Get
      Return moHistory.ResponsePending
    End Get
  End Property

  Public Overrides ReadOnly Property SequenceOrder() As Integer
    Get
      ' The value is returned as the message holds it. This class does no ordering or numbering of
      ' history items itself.
      Return moHistory.SequenceOrder
    End Get
  End Property

  Public Overrides ReadOnly Property SessionID() As String
    Get
      Return moHistory.SessionID
    End Get
  End Property

  Public Overrides ReadOnly Property Status() As DALLEDEX.OrderStatus
    Get
      ' The status comes from the message alone. Nothing here recomputes it from the fill or
      ' working volumes.
      Return moHistory.Status
    End Get
  End Property

  Public Overrides ReadOnly Property StatusDetail() As String
    Get
      Return moHistory.StatusDetail
    End Get
  End Property

  Public Overrides ReadOnly Property Tag() As String
    Get
      Return moHistory.Tag
    End Get
  End Property

  Public Overrides ReadOnly Property Time() As Date
    Get
      Return moHistory.Time
    End Get
  End Property

  Public Overrides ReadOnly Property TimeType() As TimeType
    Get
      Return moHistory.TimeType
    End Get
  End Property

  Public Overrides ReadOnly Property TotalFillVolume() As Integer
    Get
      ' No relation between TotalFillVolume, WorkingVolume and the volume pairs is enforced here.
      ' Each comes from the message independently.
      Return moHistory.TotalFillVolume
    End Get
  End Property

  Public Overrides ReadOnly Property TradeDate() As Date
    Get
      Return moHistory.TradeDate
    End Get
  End Property

  Public Overrides ReadOnly Property TrailPrice() As System.Nullable(Of Price)
    Get
      ' A trail price of zero or less is treated as no trail and returned as an empty Nullable.
      If moHistory.TrailPrice > 0 Then
        ' Unlike the limit and stop prices, this check ignores PriceType and looks only at the
        ' value. A trail of 0 gives HasValue False, while any positive trail is returned whatever
        ' the order type.
        Return moHistory.TrailPrice
      End If
      Return New Nullable(Of Price)
    End Get
  End Property

  Public Overrides ReadOnly Property UserAddress() As String
    Get
      Return moHistory.UserAddress
    End Get
  End Property

  Public Overrides ReadOnly Property UserID() As String
    Get
      Return moHistory.UserID
    End Get
  End Property

  Public Overrides ReadOnly Property Username() As String
    Get
      Return moHistory.Username
    End Get
  End Property

  Public Overrides ReadOnly Property UserSvr() As String
    Get
      Return moHistory.UserSvr
    End Get
  End Property

  Public Overrides ReadOnly Property WorkingVolume() As Integer
    Get
      Return moHistory.WorkingVolume
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeSvr() As String
    Get
      Return moHistory.ExchangeSvr
    End Get
  End Property

  Public Overrides ReadOnly Property CurrentMaxShow() As Integer
    Get
      ' The max-show pair follows the volume pairs rather than the price pairs. Both values are
      ' returned raw, with no gate.
      Return moHistory.CurrentMaxShow
    End Get
  End Property

  Public Overrides ReadOnly Property NewMaxShow() As Integer
    Get
      Return moHistory.NewMaxShow
    End Get
  End Property

  Public Overrides ReadOnly Property MaxVolume() As Integer
    Get
      Return moHistory.MaxVolume
    End Get
  End Property

  Public Overrides ReadOnly Property BuySell() As BuySell
    Get
      Return moHistory.BuySell
    End Get
  End Property

  Public Overrides ReadOnly Property OpenClose() As OpenClose
    Get
      Return moHistory.OpenClose
    End Get
  End Property

  Public Overrides ReadOnly Property AccountNumber() As String
    Get
      Return moHistory.AccountNumber
    End Get
  End Property

  Public Overrides ReadOnly Property CTI() As CTI
    Get
      Return moHistory.CTI
    End Get
  End Property

  Public Overrides ReadOnly Property Origin() As Origin
    Get
      Return moHistory.Origin
    End Get
  End Property

  Public Overrides ReadOnly Property AccountCode() As AccountCode
    Get
      Return moHistory.AccountCode
    End Get
  End Property

  Public Overrides ReadOnly Property MemberAllocation() As String
    Get
      Return moHistory.MemberAllocation
    End Get
  End Property

  Public Overrides ReadOnly Property TraderAllocation() As String
    Get
      Return moHistory.TraderAllocation
    End Get
  End Property

  Public Overrides ReadOnly Property CustomerReference() As String
    Get
      Return moHistory.CustomerReference
    End Get
  End Property

  Public Overrides ReadOnly Property TrailRevisionInterval() As Integer
    Get
      ' The trail revision values are not put through TrailPrice's sign test. A zero comes back as
      ' 0, not as an empty value.
      Return moHistory.TrailRevisionInterval
    End Get
  End Property

  Public Overrides ReadOnly Property TrailRevisionChange() As Integer
    Get
      Return moHistory.TrailRevisionChange
    End Get
  End Property

  Public Overrides ReadOnly Property OrderLink() As OrderLink
    Get
      Return moHistory.OrderLink
    End Get
  End Property

  Public Overrides ReadOnly Property OrdersLinked() As String
    Get
      Return moHistory.OrdersLinked
    End Get
  End Property

  Public Overrides ReadOnly Property SubmitTime() As Date
    Get
      Return moHistory.SubmitTime
    End Get
  End Property

  Public Overrides ReadOnly Property BillingFee() As BillingFee
    Get
      Return moHistory.BillingFee
    End Get
  End Property

  Public Overrides ReadOnly Property OmnibusAccount() As String
    Get
      Return moHistory.OmnibusAccount
    End Get
  End Property

  Public Overrides ReadOnly Property FirstExchangeTag() As String
    Get
      Return moHistory.FirstExchangeTag
    End Get
  End Property

  Public Overrides ReadOnly Property LastExchangeTag() As String
    Get
      Return moHistory.LastExchangeTag
    End Get
  End Property

  Public Overrides ReadOnly Property ExecutingGroupID() As String
    Get
      Return moHistory.ExecutingGroupID
    End Get
  End Property

  Public Overrides ReadOnly Property PrimaryUser() As DALLEDEX.PrimaryUserType
    Get
      Return moHistory.PrimaryUser
    End Get
  End Property

  Public Overrides ReadOnly Property RoutingUserID() As String
    Get
      Return moHistory.RoutingUserID
    End Get
  End Property

  Public Overrides ReadOnly Property RoutingUserName() As String
    Get
      ' Visual Basic identifiers ignore case, so RoutingUsername on the message is the same member
      ' this property's name refers to.
      Return moHistory.RoutingUsername
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeLocation() As String
    Get
      Return moHistory.ExchangeLocation
    End Get
  End Property

  Public Overrides ReadOnly Property OrderSource() As OrderSource
    Get
      Return moHistory.OrderSource
    End Get
  End Property

  Public Overrides ReadOnly Property OrderSourceMethod() As OrderSourceMethod
    Get
      Return moHistory.OrderSourceMethod
    End Get
  End Property

  Public Overrides ReadOnly Property AppType() As ApplicationType
    Get
      Return moHistory.AppType
    End Get
  End Property

  Public Overrides ReadOnly Property MasterType() As MasterType
    Get
      Return moHistory.MasterType
    End Get
  End Property

  Public Overrides ReadOnly Property TagClOrdId() As String
    Get
      ' As with RoutingUsername, the differing capitalisation of TagClOrdID does not matter to
      ' Visual Basic name lookup.
      Return moHistory.TagClOrdID
    End Get
  End Property

  Public Overrides ReadOnly Property TagOrigClOrdId() As String
    Get
      Return moHistory.TagOrigClOrdID
    End Get
  End Property

  Public Overrides ReadOnly Property TagRelationID() As String
    Get
      Return moHistory.TagRelationID
    End Get
  End Property

  Public Overrides ReadOnly Property SMPID() As String
    Get
      Return moHistory.SMPID
    End Get
  End Property

  Public Overrides ReadOnly Property AuthorizedTraderID() As String
    Get
      Return moHistory.AuthorizedTraderID
    End Get
  End Property

  Public Overrides ReadOnly Property CustOrderHandlingInst() As CustOrderHandlingInstType
    Get
      Return moHistory.CustOrderHandlingInst
    End Get
  End Property


  Public Overrides ReadOnly Property AvgPriceIndicator() As AvgPriceIndicatorType
    Get
      Return moHistory.AvgPriceIndicator
    End Get
  End Property


  Public Overrides ReadOnly Property AvgPriceGroupID() As String
    Get
      Return moHistory.AvgPriceGroupID
    End Get
  End Property


  Public Overrides ReadOnly Property ClearingTradePriceType() As ClearingTradePriceType
    Get
      Return moHistory.ClearingTradePriceType
    End Get
  End Property

  Public Overrides ReadOnly Property InstructionExtra() As Dictionary(Of String, String)
    Get
      ' The dictionary the message returns is handed to the caller directly. No copy is made in
      ' this getter, so a change a caller makes affects whatever that dictionary is shared with.
      Return moHistory.InstructionExtra
    End Get
  End Property

  Public Overrides ReadOnly Property ATSRegulatoryID() As String
    Get
      Return moHistory.ATSRegulatoryID
    End Get
  End Property


  ''' <summary>
  ''' poHistory must not be Nothing, because every property dereferences it. The base constructor
  ''' receives the order, and Activation relies on that order's Market.
  ''' </summary>
  Public Sub New(ByVal poHost As Host, ByVal poOrder As Order, ByVal poHistory As DALLEDEX.Messages.MsgOrderHistoryItem2)
    ' Visual Basic requires the base constructor call to come first. While it runs, moHistory is
    ' still Nothing, so no getter of this class can return message data until the next line has
    ' executed.
    MyBase.New(poHost, poOrder)
    ' The message passed in becomes the source for every later property read. Nothing is validated
    ' or cached at this point.
    moHistory = poHistory
  End Sub
End Class
