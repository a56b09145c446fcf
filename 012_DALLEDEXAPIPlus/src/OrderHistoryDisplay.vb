''' <summary>
''' Wraps one OrderHistory entry and exposes its fields as read-only, display-ready properties,
''' mostly by passing values through or turning them into text with ToString. Prices are formatted
''' with Price.ToDisplay against the Market of the entry's parent Order. The Summary_ properties
''' hand this entry's raw values to shared Order helpers to build their text. A few properties do
''' more: exchange tags are re-encoded for some exchange prefixes, InstructionExtra is sorted and
''' flattened into one string, and ATSRegulatoryID is mapped onto an enum name when it parses. No
''' property caches a result, so each call reads the wrapped entry again.
''' </summary>
Public Class OrderHistoryDisplay
  Private moHost As Host
  ''' <summary>
  ''' Every property reads through this entry, and many also read through its Order and that Order's
  ''' Market. It must therefore be set and carry an Order before any property is read, and the
  ''' constructor is the only place it is assigned.
  ''' </summary>
  Private moOrderHistory As OrderHistory

  Public ReadOnly Property UniqueID As String
    Get
      ' UniqueID, Market, Account and Fills come from the parent Order rather than from fields of
      ' this history entry.
      Return moOrderHistory.Order.UniqueID
    End Get
  End Property

  ''' <summary>
  ''' Date and Time both return the entry's Time value, and neither strips the time-of-day part.
  ''' </summary>
  Public ReadOnly Property [Date] As Date
    Get
      Return moOrderHistory.Time
    End Get
  End Property

  Public ReadOnly Property Time As Date
    Get
      Return moOrderHistory.Time
    End Get
  End Property

  Public ReadOnly Property ExchangeTime As Date
    Get
      Return moOrderHistory.ExchangeTime
    End Get
  End Property

  Public ReadOnly Property Status As String
    Get
      ' Non-string fields such as this one are turned into text with ToString.
      Return moOrderHistory.Status.ToString
    End Get
  End Property

  Public ReadOnly Property StatusDetail As String
    Get
      Return moOrderHistory.StatusDetail
    End Get
  End Property

  Public ReadOnly Property WorkingVolume As Integer
    Get
      Return moOrderHistory.WorkingVolume
    End Get
  End Property

  Public ReadOnly Property TotalFillVolume As Integer
    Get
      Return moOrderHistory.TotalFillVolume
    End Get
  End Property

  Public ReadOnly Property Change As String
    Get
      Return moOrderHistory.Change.ToString
    End Get
  End Property

  Public ReadOnly Property ResponsePending As String
    Get
      Return moOrderHistory.ResponsePending.ToString
    End Get
  End Property

  Public ReadOnly Property Market As String
    Get
      Return moOrderHistory.Order.Market.Display.Description(True)
    End Get
  End Property

  Public ReadOnly Property Account As String
    Get
      Return moOrderHistory.Order.Account.Display.Description()
    End Get
  End Property

  Public ReadOnly Property BuySell As String
    Get
      Return moOrderHistory.BuySell.ToString()
    End Get
  End Property

  Public ReadOnly Property PriceType As String
    Get
      Return moOrderHistory.PriceType.ToString()
    End Get
  End Property

  Public ReadOnly Property TimeType As String
    Get
      Return moOrderHistory.TimeType.ToString()
    End Get
  End Property

  Public ReadOnly Property CurrentVolume As Integer
    Get
      Return moOrderHistory.CurrentVolume
    End Get
  End Property

  Public ReadOnly Property CurrentMaxShow As Integer
    Get
      Return moOrderHistory.CurrentMaxShow
    End Get
  End Property

  Public ReadOnly Property CurrentLimitPrice As String
    Get
      ' Limit and stop prices are formatted according to the parent Order's Market rather than
      ' shown as raw numbers.
      Return Price.ToDisplay(moOrderHistory.Order.Market, moOrderHistory.CurrentLimitPrice)
    End Get
  End Property

  Public ReadOnly Property CurrentStopPrice As String
    Get
      Return Price.ToDisplay(moOrderHistory.Order.Market, moOrderHistory.CurrentStopPrice)
    End Get
  End Property

  Public ReadOnly Property NewVolume As Integer
    Get
      Return moOrderHistory.NewVolume
    End Get
  End Property

  Public ReadOnly Property NewMaxShow As Integer
    Get
      Return moOrderHistory.NewMaxShow
    End Get
  End Property

  Public ReadOnly Property NewLimitPrice As String
    Get
      ' New prices use the same Market-based formatting as the current ones, so the two read alike
      ' when shown side by side.
      Return Price.ToDisplay(moOrderHistory.Order.Market, moOrderHistory.NewLimitPrice)
    End Get
  End Property

  Public ReadOnly Property NewStopPrice As String
    Get
      Return Price.ToDisplay(moOrderHistory.Order.Market, moOrderHistory.NewStopPrice)
    End Get
  End Property

  Public ReadOnly Property ExchangeOrderID As String
    Get
      Return moOrderHistory.ExchangeOrderID
    End Get
  End Property

  Public ReadOnly Property ExchangeID As String
    Get
      Return moOrderHistory.ExchangeID
    End Get
  End Property

  Public ReadOnly Property ExchangeLoginID As String
    Get
      Return moOrderHistory.ExchangeLoginID
    End Get
  End Property

  Public ReadOnly Property ExecutingLoginID As String
    Get
      Return moOrderHistory.ExecutingLoginID
    End Get
  End Property

  Public ReadOnly Property TradeDate As Date
    Get
      Return moOrderHistory.TradeDate
    End Get
  End Property

  Public ReadOnly Property Username As String
    Get
      Return moOrderHistory.Username
    End Get
  End Property

  Public ReadOnly Property UserAddress As String
    Get
      Return moOrderHistory.UserAddress
    End Get
  End Property

  Public ReadOnly Property OpenClose As String
    Get
      Return moOrderHistory.OpenClose.ToString()
    End Get
  End Property

  Public ReadOnly Property AccountNumber As String
    Get
      Return moOrderHistory.AccountNumber
    End Get
  End Property

  Public ReadOnly Property CTI As String
    Get
      Return moOrderHistory.CTI.ToString()
    End Get
  End Property

  Public ReadOnly Property Origin As String
    Get
      Return moOrderHistory.Origin.ToString()
    End Get
  End Property

  Public ReadOnly Property AccountCode As String
    Get
      Return moOrderHistory.AccountCode.ToString()
    End Get
  End Property

  Public ReadOnly Property MemberAllocation As String
    Get
      Return moOrderHistory.MemberAllocation
    End Get
  End Property

  Public ReadOnly Property TraderAllocation As String
    Get
      Return moOrderHistory.TraderAllocation
    End Get
  End Property

  Public ReadOnly Property CustomerReference As String
    Get
      Return moOrderHistory.CustomerReference
    End Get
  End Property

  Public ReadOnly Property BillingFee As String
    Get
      Return moOrderHistory.BillingFee.ToString()
    End Get
  End Property

  Public ReadOnly Property OmnibusAccount As String
    Get
      Return moOrderHistory.OmnibusAccount
    End Get
  End Property

  Public ReadOnly Property Tag As String
    Get
      Return moOrderHistory.Tag
    End Get
  End Property

  Public ReadOnly Property TrailPrice As String
    Get
      ' A trail price is shown only for non-Market price types. A Market price type gives "" even
      ' when the entry carries a trail value.
      If moOrderHistory.PriceType <> DALLEDEX.PriceType.Market Then
        Return Price.ToDisplay(moOrderHistory.Order.Market, moOrderHistory.TrailPrice)
      End If
      Return ""
    End Get
  End Property

  Public ReadOnly Property OrderLink As String
    Get
      Return moOrderHistory.OrderLink.ToString()
    End Get
  End Property

  Public ReadOnly Property OrdersLinked As String
    Get
      Return moOrderHistory.OrdersLinked.ToString()
    End Get
  End Property

  Public ReadOnly Property Fills As String
    Get
      ' Fills come from the parent Order's Trades. Every history entry of the same order therefore
      ' shows the same aggregate text, not a value as of this entry.
      Return moOrderHistory.Order.Trades.Aggregates
    End Get
  End Property

  Public ReadOnly Property OrderHostedAt As String
    Get
      ' Where the order is hosted is worked out by a shared Order helper from this entry's account
      ' server and exchange order ID.
      Return Order.GetOrderHostedAt(moOrderHistory.AccountSvr, moOrderHistory.ExchangeOrderID)
    End Get
  End Property

  Public ReadOnly Property OrderControlledBy As String
    Get
      ' Control is judged from this entry's link, trail price, price type, relation tag and
      ' activation, plus the Order's Market. The trail is passed raw here, whereas
      ' Summary_OrderType is given the formatted TrailPrice string.
      Return Order.GetOrderControlledBy(moOrderHistory.OrderLink, moOrderHistory.TrailPrice,
                                        moOrderHistory.PriceType,
                                        moOrderHistory.Order.Market, moOrderHistory.TagRelationID, moOrderHistory.Activation)
    End Get
  End Property

  Public ReadOnly Property Summary_Status As String
    Get
      ' Status text combines status, change, detail, fill and current volumes, and price type, all
      ' taken from this entry. The only outside input is the market type, which is read from the
      ' parent Order's Market.
      Return Order.GetStatusSummary(moOrderHistory.Status, moOrderHistory.Change, moOrderHistory.StatusDetail,
                                    moOrderHistory.TotalFillVolume, moOrderHistory.CurrentVolume,
                                    moOrderHistory.PriceType, moOrderHistory.Order.Market.Type)
    End Get
  End Property

  Public ReadOnly Property Summary_Volume As String
    Get
      ' Volume text is built only from the total filled volume and the current volume.
      Return Order.GetVolumeSummary(moOrderHistory.TotalFillVolume, moOrderHistory.CurrentVolume)
    End Get
  End Property

  Public ReadOnly Property Summary_OrderType As String
    Get
      ' The limit, stop and trail arguments are the formatted display strings from this class, not
      ' raw prices. A Market order therefore passes "" as its trail.
      Return Order.GetOrderTypeSummary(moOrderHistory.PriceType,
                                       moOrderHistory.TimeType,
                                       CurrentLimitPrice,
                                       CurrentStopPrice,
                                       moOrderHistory.OrderLink,
                                       TrailPrice,
                                       moOrderHistory.Activation,
                                       moOrderHistory.CurrentMaxShow,
                                       moOrderHistory.MaxVolume)
    End Get
  End Property

  Public ReadOnly Property Summary_Activation As String
    Get
      ' Summary_Activation and ActivationValue both return Activation.ToDisplay, so the two always
      ' match.
      Return moOrderHistory.Activation.ToDisplay()
    End Get
  End Property

  ''' <summary>
  ''' The app name, if known.
  ''' </summary>
  Public ReadOnly Property AppName As String
    Get
      Return moOrderHistory.AppName
    End Get
  End Property

  ''' <summary>
  ''' The account svr handling the user.
  ''' </summary>
  Public ReadOnly Property AccountSvr As String
    Get
      Return moOrderHistory.AccountSvr
    End Get
  End Property

  ''' <summary>
  ''' The user svr.
  ''' </summary>
  Public ReadOnly Property UserSvr As String
    Get
      Return moOrderHistory.UserSvr
    End Get
  End Property

  ''' <summary>
  ''' The exchange svr handling the account
  ''' </summary>
  Public ReadOnly Property ExchangeSvr As String
    Get
      Return moOrderHistory.ExchangeSvr
    End Get
  End Property

  ''' <summary>
  ''' If available, the First Exchange Tag issued for the original order
  ''' </summary>
  Public ReadOnly Property FirstExchangeTag As String
    Get
      ' The exchange prefix is the part of ExchangeID before its first underscore, compared after
      ' UCase so case does not matter. For example, "cme_X" gives "CME".
      Dim lsaExchangeTokens As String() = Split(moOrderHistory.ExchangeID, "_")
      Select Case UCase(lsaExchangeTokens(0))
        Case "CME", "DVCME", "L", "DVL"
          ' For these prefixes, a CCTS price type keeps the tag as stored; any other price type
          ' has the tag parsed as an Integer and passed to ByteUtil.ToBase36.
          If moOrderHistory.PriceType = DALLEDEX.PriceType.CCTS Then
            Return moOrderHistory.FirstExchangeTag
          End If
          Dim liTemp As Integer = 0
          ' If the tag is not a valid Integer, TryParse leaves liTemp at 0 and ToBase36(0) is
          ' returned rather than the stored text.
          Integer.TryParse(moOrderHistory.FirstExchangeTag, liTemp)
          Return ByteUtil.ToBase36(liTemp)
        Case Else
          ' Any other exchange prefix returns the stored tag unchanged.
          Return moOrderHistory.FirstExchangeTag
      End Select
    End Get
  End Property

  ''' <summary>
  ''' The most recent Exchange Tag issued for the order.
  ''' For orders not yet modified since they were submitted, FirstExchangeTag and LastExchangeTag will be equal.
  ''' </summary>
  Public ReadOnly Property LastExchangeTag As String
    Get
      ' This uses the same prefix rule and encoding as FirstExchangeTag, so a change to one should
      ' be mirrored in the other to keep the two tags comparable.
      Dim lsaExchangeTokens As String() = Split(moOrderHistory.ExchangeID, "_")
      Select Case UCase(lsaExchangeTokens(0))
        Case "CME", "DVCME", "L", "DVL"
          If moOrderHistory.PriceType = DALLEDEX.PriceType.CCTS Then
            Return moOrderHistory.LastExchangeTag
          End If
          Dim liTemp As Integer = 0
          Integer.TryParse(moOrderHistory.LastExchangeTag, liTemp)
          Return ByteUtil.ToBase36(liTemp)
        Case Else
          Return moOrderHistory.LastExchangeTag
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Initialized to FirstExchangeTag. If the order is successfully changed, the NewExchangeTag is copied to TagOrigClOrdId and NewExchangeTag set to the tag issued for the modified order.
  ''' </summary>
  Public ReadOnly Property TagClOrdId As String
    Get
      Return moOrderHistory.TagClOrdId
    End Get
  End Property

  ''' <summary>
  ''' Initialized to FirstExchangeTag. If the order is successfully changed, the NewExchangeTag is copied to TagOrigClOrdId and NewExchangeTag set to the tag issued for the modified order.
  ''' </summary>
  Public ReadOnly Property TagOrigClOrdId As String
    Get
      Return moOrderHistory.TagOrigClOrdId
    End Get
  End Property

  Public ReadOnly Property TagRelationID As String
    Get
      Return moOrderHistory.TagRelationID
    End Get
  End Property

  Public ReadOnly Property ActivationType As String
    Get
      ' Only the name of the activation's Type is returned here; the displayed activation value is
      ' in ActivationValue.
      Return moOrderHistory.Activation.Type.ToString()
    End Get
  End Property

  Public ReadOnly Property ActivationValue As String
    Get
      Return moOrderHistory.Activation.ToDisplay()
    End Get
  End Property

  Public ReadOnly Property TrailRevisionInterval As Integer
    Get
      Return moOrderHistory.TrailRevisionInterval
    End Get
  End Property

  Public ReadOnly Property TrailRevisionChange As Integer
    Get
      Return moOrderHistory.TrailRevisionChange
    End Get
  End Property

  Public ReadOnly Property ExchangeLocation As String
    Get
      Return moOrderHistory.ExchangeLocation
    End Get
  End Property

  Public ReadOnly Property PrimaryUser As String
    Get
      Return moOrderHistory.PrimaryUser.ToString()
    End Get
  End Property

  Public ReadOnly Property MasterType As String
    Get
      Return moOrderHistory.MasterType.ToString()
    End Get
  End Property

  Public ReadOnly Property RoutingUsername As String
    Get
      Return moOrderHistory.RoutingUserName
    End Get
  End Property

  Public ReadOnly Property AppType As String
    Get
      Return moOrderHistory.AppType.ToString()
    End Get
  End Property

  Public ReadOnly Property OrderSource As String
    Get
      Return moOrderHistory.OrderSource.ToString()
    End Get
  End Property

  Public ReadOnly Property OrderSourceMethod As String
    Get
      Return moOrderHistory.OrderSourceMethod.ToString()
    End Get
  End Property

  Public ReadOnly Property SMPID As String
    Get
      Return moOrderHistory.SMPID
    End Get
  End Property

  Public ReadOnly Property AuthorizedTraderID As String
    Get
      Return moOrderHistory.AuthorizedTraderID
    End Get
  End Property


  Public ReadOnly Property InstructionExtra As String
    Get
      ' The pairs are copied into a new list so that sorting does not touch the source. They are
      ' then sorted by key with String.CompareTo, which is culture-sensitive.
      Dim laList As New List(Of KeyValuePair(Of String, String))(moOrderHistory.InstructionExtra)
      laList.Sort(Function(ByVal k1 As KeyValuePair(Of String, String), k2 As KeyValuePair(Of String, String)) _
                    k1.Key.CompareTo(k2.Key))
      Dim laStrings As New List(Of String)
      For Each loPair In laList
        ' Each pair is written as key='value' and the pairs are joined with ", ". For example,
        ' {b:2, a:1} gives a='1', b='2'. Quotes inside values are not escaped.
        laStrings.Add(String.Format("{0}='{1}'", loPair.Key, loPair.Value))
      Next
      Return String.Join(", ", laStrings)
    End Get
  End Property

  Public ReadOnly Property ATSRegulatoryID As String
    Get
      Dim laRegulatoryID As UInteger = 0
      ' A numeric ID above zero is shown as the ATSRegulatoryIDType name for that number, or as
      ' its digits if no member matches. An ID that is zero, negative or not a number falls
      ' through and is returned as stored.
      If UInteger.TryParse(moOrderHistory.ATSRegulatoryID, laRegulatoryID) Then
        If laRegulatoryID > 0 Then
          Return CType(laRegulatoryID, ATSRegulatoryIDType).ToString()
        End If
      End If
      Return moOrderHistory.ATSRegulatoryID
    End Get
  End Property

  ''' <summary>
  ''' The constructor is Friend, so instances are created only inside this assembly; both arguments
  ''' are stored as given without checks.
  ''' </summary>
  Friend Sub New(ByVal poHost As Host, ByVal poOrderHistory As OrderHistory)
    moHost = poHost
    moOrderHistory = poOrderHistory
  End Sub
End Class
