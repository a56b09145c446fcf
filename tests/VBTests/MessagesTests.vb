Imports DALLEDEX
Imports DALLEDEX.Messages
Imports Xunit

''' <summary>
''' Messages (001+016): each message family is built, encoded, decoded through the factory the
''' connections use (type, version and body) and compared field by field; arrays and compressed
''' batches unpack; an older version reads only the fields it holds.
''' </summary>
Public Class MessagesTests

    ''' <summary>Sends a message the way a connection does: type, version and body through the factory.</summary>
    Private Shared Function RoundTrip(Of T As Message)(poMessage As T) As T
        ' Rebuilds the message from only its type number, its version and its encoded body, so
        ' every assertion below checks what the bytes carry, not what the original object still
        ' holds.
        Dim loCopy As Message = Message.GetMessageFromMessageType(CShort(poMessage.MessageType), poMessage.MessageVersion, poMessage.Bytes)
        Assert.NotNull(loCopy)
        ' xUnit's IsType demands the exact class, not a subclass, so a factory that maps the type
        ' number to a base or sibling class fails here before any field is compared.
        Assert.IsType(Of T)(loCopy)
        Return DirectCast(loCopy, T)
    End Function

    Private Shared Function P(value As Decimal) As Price
        Return New Price(value)
    End Function

    ''' <summary>
    ''' Covers a nested object, a list of sub-records, whole messages carried inside another
    ''' message, and the scrubbed copy kept for logging.
    ''' </summary>
    <Fact>
    Public Sub Login_RequestAndResponseWithExchangesAndNestedMessages_RoundTrip()
        Dim loLogin As New MsgLogin With {.Username = "trader1", .Password = "secret", .Firm = "Firm A", .AppName = "T4",
                                          .AutoAccountSubscribe = True, .APISystem = APISystem.T4Plus, .Culture = "en-GB"}
        ' The nested provider object is filled after construction, so the encoding must write it
        ' and not only the top-level properties.
        loLogin.InternetProviders.Level3 = 42
        Dim loLoginCopy As MsgLogin = RoundTrip(loLogin)
        Assert.Equal("trader1", loLoginCopy.Username)
        Assert.Equal("secret", loLoginCopy.Password)
        Assert.Equal("Firm A", loLoginCopy.Firm)
        Assert.True(loLoginCopy.AutoAccountSubscribe)
        Assert.Equal(APISystem.T4Plus, loLoginCopy.APISystem)
        Assert.Equal(42, loLoginCopy.InternetProviders.Level3)
        ' NewPassword was never set and comes back as an empty string, not Nothing.
        Assert.Equal("", loLoginCopy.NewPassword)
        ' The connection log gets the login without its password.
        Dim loLogged As New MsgLogin(loLogin.MessageVersion, loLogin.GetScrubbedBytes(loLogin.Bytes))
        ' Only the password is masked; the username checked next comes from the same scrubbed
        ' bytes and survives.
        Assert.Equal("***", loLogged.Password)
        Assert.Equal("trader1", loLogged.Username)
        ' The original object keeps its real password, so scrubbing for the log leaves the message
        ' that is sent unchanged.
        Assert.Equal("secret", loLogin.Password)

        Dim loResponse As New MsgLoginResponse2 With {.Result = LoginResult.Success, .UserID = "U1", .Username = "trader1",
                                                      .Roles = "|Trading|", .PwdExpiresAt = New Date(2027, 1, 2, 3, 4, 5), .ServerVersion = "4.7.1"}
        ' Exchanges holds sub-records and Messages holds full messages; the copy can rebuild both
        ' lists only if both are written into the body.
        loResponse.Exchanges.Add(New MsgLoginResponse2.Exchange With {.ExchangeID = "CME_Eq", .Description = "CME Equity", .ContractType = ContractType.Future, .UDS = True})
        loResponse.Messages.Add(New MsgNotification With {.Text = "Welcome", .Important = True})
        Dim loCopy As MsgLoginResponse2 = RoundTrip(loResponse)
        Assert.Equal(LoginResult.Success, loCopy.Result)
        Assert.Equal("U1", loCopy.UserID)
        Assert.Equal(New Date(2027, 1, 2, 3, 4, 5), loCopy.PwdExpiresAt)
        Assert.Single(loCopy.Exchanges)
        Assert.Equal("CME_Eq", loCopy.Exchanges(0).ExchangeID)
        Assert.Equal(ContractType.Future, loCopy.Exchanges(0).ContractType)
        Assert.True(loCopy.Exchanges(0).UDS)
        ' Assert.Single checks there is exactly one nested message and returns it; the type check
        ' shows it decodes as its own class, not as a bare Message.
        Dim loNested As MsgNotification = Assert.IsType(Of MsgNotification)(Assert.Single(loCopy.Messages))
        Assert.Equal("Welcome", loNested.Text)
        Assert.True(loNested.Important)
        ' The login answer goes by three names in the client; they are one type.
        Assert.Equal(MessageType.LoginMasterResponse, loCopy.MessageType)
        Assert.Equal(MessageType.LoginResponse, loCopy.MessageType)
    End Sub

    ''' <summary>
    ''' Market details with spread legs and optional prices, then a depth book with real and implied
    ''' lines, mode and trade sections, then a refused subscription.
    ''' </summary>
    <Fact>
    Public Sub MarketData_DetailsLegsAndDepthBook_RoundTrip()
        ' MinCabPrice is set to Nothing and VTT to an empty string, so both unset forms must
        ' survive the encoding apart from real values.
        Dim loDetails As New MsgMarketDetails With {.MarketID = "XCME_Eq ES (Z26)", .ExchangeID = "CME_Eq", .ContractID = "ES",
                                                    .ContractType = ContractType.Future, .ExpiryDate = 20261218, .StrikePrice = P(4500.25D),
                                                    .MinCabPrice = Nothing, .VTT = "", .Decimals = 2}
        loDetails.Legs.Add(0, "XCME_Eq ES (Z26)", 1, "", "", P(-1.5D), 0)
        ' The second leg has a volume of -1 and no price, checking that a negative volume and an
        ' absent price both encode.
        loDetails.Legs.Add(1, "XCME_Eq ES (H27)", -1, "", "0.5", Nothing, 1)
        loDetails.SetMinPriceIncrement(P(0.25D))
        ' With an increment of 0.25 and a tick value of 12.5, the expected point value is 12.5 /
        ' 0.25 = 50, as asserted after the round trip.
        loDetails.SetTickValue(12.5R, 12.5R)
        Dim loCopy As MsgMarketDetails = RoundTrip(loDetails)
        Assert.Equal("XCME_Eq ES (Z26)", loCopy.MarketID)
        Assert.Equal(20261218, loCopy.ExpiryDate)
        Assert.Equal(P(4500.25D), loCopy.StrikePrice.Value)
        ' A Nothing price decodes as no value rather than zero, so readers test HasValue before
        ' reading Value.
        Assert.False(loCopy.MinCabPrice.HasValue)
        Assert.Equal(P(0.25D), loCopy.MinPriceIncrement)
        Assert.Equal(50D, loCopy.PointValue)
        Assert.Equal(2, loCopy.Legs.Count)
        Assert.Equal(-1, loCopy.Legs(1).Volume)
        Assert.Equal(P(-1.5D), loCopy.Legs(0).Price.Value)
        Assert.False(loCopy.Legs(1).Price.HasValue)
        Assert.Equal("0.5", loCopy.Legs(1).Delta)
        ' Indexing past the last of the two legs gives Nothing instead of throwing.
        Assert.Null(loCopy.Legs(2))

        ' The time is created with UTC kind; the copy must keep that kind, not only the clock
        ' value.
        Dim loDepth As New MsgMarketDepthD With {.MarketID = "XCME_Eq ES (Z26)", .Time = New Date(2026, 12, 1, 14, 30, 0, DateTimeKind.Utc)}
        Dim loBook As New MsgMarketDepthD.DepthData
        loBook.Bids.Add(New MsgMarketDepthD.DepthLine(P(4500D), 10, 3))
        loBook.Offers.Add(New MsgMarketDepthD.DepthLine(P(4500.25D), 7, 2))
        loBook.ImpliedBids.Add(New MsgMarketDepthD.DepthLine(P(4500D), 5, 1))
        ' Depth, mode and trade are separate sections, each set through its own setter and read
        ' back through Mode, GetDepth and GetTrade.
        loDepth.SetDepth(loBook)
        loDepth.SetMode(New MsgMarketDepthD.ModeData With {.Mode = MarketMode.Open})
        loDepth.SetTrade(New MsgMarketDepthD.TradeData With {.LastTradePrice = P(4500.25D), .LastTradeVolume = 2, .TotalTradedVolume = 900})
        Dim loDepthCopy As MsgMarketDepthD = RoundTrip(loDepth)
        Assert.Equal(MarketMode.Open, loDepthCopy.Mode)
        Assert.Equal(DateTimeKind.Utc, loDepthCopy.Time.Kind)
        Assert.Equal(P(4500.25D), loDepthCopy.GetDepth.Offers(0).Price)
        ' At 4500 the bids hold 10 real and 5 implied contracts, so the best bid with implied
        ' volume must read 10 + 5 = 15, while the real line alone reports its 3 orders.
        Assert.Equal(3, loDepthCopy.GetDepth.Bids(0).NumOfOrders)
        ' Real and implied lines at one price add up.
        Assert.Equal(15, loDepthCopy.GetDepth.BestBidWithImplied.Volume)
        Assert.Equal(900, loDepthCopy.GetTrade.TotalTradedVolume)
        Assert.Equal(P(4500.25D), loDepthCopy.GetTrade.LastTradePrice.Value)

        ' A refused subscription becomes a depth in Rejected mode for the same market.
        Dim loReject As New MsgMarketDepthSubscribeReject With {.MarketID = "XCME_Eq ES (Z26)", .Reason = "No permission"}
        ' The reject is round-tripped first and then handed to the MsgMarketDepthD constructor; no
        ' mode was set on the reject, yet the depth comes out Rejected.
        Dim loRejected As New MsgMarketDepthD(RoundTrip(loReject))
        Assert.Equal(MarketMode.Rejected, loRejected.Mode)
        Assert.Equal("XCME_Eq ES (Z26)", loRejected.MarketID)
    End Sub

    ''' <summary>
    ''' An order submission with an extra-instructions dictionary, then a batch mixing a full order
    ''' update and a status-only update.
    ''' </summary>
    <Fact>
    Public Sub Orders_SubmissionAndUpdateBatch_RoundTrip()
        Dim loSubmit As New MsgOrderSubmission2 With {.AccountID = "A1", .MarketID = "M1", .OrderLink = OrderLink.None,
                                                      .InstructionExtra = New Dictionary(Of String, String) From {{"Algo", "TWAP"}}}
        ' Add appends a new order record to the submission and returns it, so the assignments
        ' below fill the record the message will encode.
        Dim loOrder As MsgOrderSubmission2.Order = loSubmit.Add()
        loOrder.UniqueID = "ORDER-1"
        loOrder.BuySell = BuySell.Sell
        loOrder.PriceType = PriceType.Limit
        loOrder.Volume = 5
        loOrder.LimitPrice = P(101.5D)
        Dim loSubmitCopy As MsgOrderSubmission2 = RoundTrip(loSubmit)
        Assert.Equal(1, loSubmitCopy.Count)
        Assert.Equal("ORDER-1", loSubmitCopy(0).UniqueID)
        Assert.Equal(BuySell.Sell, loSubmitCopy(0).BuySell)
        Assert.Equal(P(101.5D), loSubmitCopy(0).LimitPrice.Value)
        ' Only a limit price was set; the stop price must decode as no value.
        Assert.False(loSubmitCopy(0).StopPrice.HasValue)
        Assert.Equal("TWAP", loSubmitCopy.InstructionExtra("Algo"))

        ' A batch carries a full update with fills and a later status change of the same order.
        Dim loUpdate As New MsgOrderUpdateD With {.UniqueID = "ORDER-1", .AccountID = "A1", .MarketID = "M1",
                                                  .Change = OrderChange.PartialFill, .Status = OrderStatus.Working, .CurrentLimitPrice = P(101.5D)}
        ' Trades.Add takes positional values; the second, 2, is the fill volume and "T-1" the
        ' exchange trade ID, both checked on the copy.
        loUpdate.Trades.Add(1, 2, P(101.5D), 3, New Date(2026, 12, 1), "T-1", New Date(2026, 12, 1), "", "", New Date(2026, 12, 1))
        Dim loStatus As New MsgOrderUpdateStatusD With {.UniqueID = "ORDER-1", .Change = OrderChange.RevisionSuccess, .CurrentVolume = 4}
        Dim loBatch As New MsgOrderUpdateMultiD With {.AccountID = "A1", .MarketID = "M1", .Historical = True}
        loBatch.List.Add(loUpdate)
        loBatch.List.Add(loStatus)
        ' The batch keeps its own account, market and historical flag besides its children.
        Dim loBatchCopy As MsgOrderUpdateMultiD = RoundTrip(loBatch)
        Assert.Equal("A1", loBatchCopy.AccountID)
        Assert.True(loBatchCopy.Historical)
        Assert.Equal(2, loBatchCopy.Count)
        Dim loUpdateCopy As MsgOrderUpdateD = Assert.IsType(Of MsgOrderUpdateD)(loBatchCopy(0))
        ' Inside the batch the full update reports the single-update message type.
        Assert.Equal(MessageType.OrderUpdateSingleD, loUpdateCopy.MessageType)
        Assert.Equal(OrderChange.PartialFill, loUpdateCopy.Change)
        Dim loTrade As MsgOrderUpdateD.Trade = Assert.Single(loUpdateCopy.Trades)
        Assert.Equal(2, loTrade.Volume)
        Assert.Equal("T-1", loTrade.ExchangeTradeID)
        ' The second child decodes as the status class, so the batch keeps each child's own type
        ' and their order.
        Dim loStatusCopy As MsgOrderUpdateStatusD = Assert.IsType(Of MsgOrderUpdateStatusD)(loBatchCopy(1))
        Assert.Equal("ORDER-1", loStatusCopy.UniqueID)
        Assert.Equal(4, loStatusCopy.CurrentVolume)
    End Sub

    <Fact>
    Public Sub Accounts_UpdateDetailsAndFirmSettings_RoundTrip()
        ' FilledDelta is Nothing and WorkingDelta is negative, so both an absent value and a
        ' signed decimal are exercised.
        Dim loUpdate As New MsgAccountUpdate2 With {.AccountID = "A1", .Balance = 1000.5D, .FilledDelta = Nothing, .WorkingDelta = -2.25D,
                                                    .Status = AccountStatus.Unrestricted, .MarginTime = New Date(2026, 12, 1, 9, 0, 0)}
        Dim loCopy As MsgAccountUpdate2 = RoundTrip(loUpdate)
        Assert.Equal(1000.5D, loCopy.Balance)
        Assert.False(loCopy.FilledDelta.HasValue)
        Assert.Equal(-2.25D, loCopy.WorkingDelta.Value)
        Assert.Equal(AccountStatus.Unrestricted, loCopy.Status)
        Assert.Equal(New Date(2026, 12, 1, 9, 0, 0), loCopy.MarginTime)

        ' The account details written in 001 travel inside MsgAccountDetails2.
        Dim loDetails As New MsgAccountDetails With {.AccountID = "A1", .Account = "ACC-001", .AccountName = "Main"}
        ' The details object travels as a field of the wrapper; its fields come back through the
        ' wrapper's Details.
        Dim loWrapped As MsgAccountDetails2 = RoundTrip(New MsgAccountDetails2 With {.AccountID = "A1", .Details = loDetails})
        Assert.Equal("ACC-001", loWrapped.Details.Account)
        Assert.Equal("Main", loWrapped.Details.AccountName)

        ' Firm settings (016) keep the JSON detail values they were given.
        Dim loFirm As New MsgFirmContract With {.FirmID = "F1", .ContractID = "ES", .Enabled = ThreeState.True, .Margin = 1250.5R}
        ' FromInvariant parses the JSON text into the details object; ToInvariant on the copy must
        ' give the identical text, so field order and formatting survive.
        loFirm.AutoLiquidate = AutoLiquidateDetails.FromInvariant("{""Enabled"":true,""Level"":3}")
        Dim loFirmCopy As MsgFirmContract = RoundTrip(loFirm)
        Assert.Equal(ThreeState.True, loFirmCopy.Enabled)
        Assert.Equal(1250.5R, loFirmCopy.Margin)
        Assert.Equal("{""Enabled"":true,""Level"":3}", AutoLiquidateDetails.ToInvariant(loFirmCopy.AutoLiquidate))
    End Sub

    ''' <summary>
    ''' A contract trade message holds items of different kinds; each must decode as the subclass it
    ''' was built as.
    ''' </summary>
    <Fact>
    Public Sub Contracts_TradeItemsKeepTheirKind()
        Dim loMsg As New MsgContractTradeD2 With {.ExchangeID = "CME_Eq", .ContractID = "ES"}
        loMsg.Items.Add(New MsgContractTradeD2.Trade With {.MarketID = "M1", .LastTradePrice = P(10D), .LastTradeVolume = 3, .OrderVolumes = {1, -2}})
        loMsg.Items.Add(New MsgContractTradeD2.ExpiryMode With {.Mode = MarketMode.PreOpen, .ExpiryDate = 20261218})
        ' A plain Item with its Type set by hand, not a subclass, carries the settlement details.
        loMsg.Items.Add(New MsgContractTradeD2.Item With {.Type = MsgContractTradeD2.ItemType.SettlementDetails, .MarketID = "M1", .SettlementPrice = P(9.75D)})
        Dim loCopy As MsgContractTradeD2 = RoundTrip(loMsg)
        Assert.Equal(3, loCopy.Items.Count)
        Dim loTrade As MsgContractTradeD2.Trade = Assert.IsType(Of MsgContractTradeD2.Trade)(loCopy.Items(0))
        ' Type on the Trade subclass was never set, yet it reads Trade, so the subclass supplies
        ' its own kind.
        Assert.Equal(MsgContractTradeD2.ItemType.Trade, loTrade.Type)
        Assert.Equal("M1", loTrade.MarketID)
        ' The whole array, its negative entry included, comes back in order.
        Assert.Equal({1, -2}, loTrade.OrderVolumes)
        Dim loMode As MsgContractTradeD2.ExpiryMode = Assert.IsType(Of MsgContractTradeD2.ExpiryMode)(loCopy.Items(1))
        Assert.Equal(MarketMode.PreOpen, loMode.Mode)
        Assert.Equal(20261218, loMode.ExpiryDate)
        Assert.Equal(MsgContractTradeD2.ItemType.SettlementDetails, loCopy.Items(2).Type)
        Assert.Equal(P(9.75D), loCopy.Items(2).SettlementPrice.Value)
    End Sub

    <Fact>
    Public Sub RTD_PositionAndDepthForExcel_RoundTrip()
        ' Arguments are positional; the checks below pin the account ID, the account number, a buy
        ' count of 3, the average open price of 100.25 and a UPL of 25, and DayUPL is one of the
        ' Nothing arguments.
        Dim loPosition As New MsgRTDPositionUpdate("A1", "ACC-001", "M1", 3, 1, 0, 0, 12.5D, 100D, 0D, 2, 3, 1, New Date(2026, 12, 1), 0D, 2,
                                                   4.2D, 0, 90D, P(100.25D), P(200.5D), Nothing, Nothing, Nothing, Nothing, Nothing,
                                                   Nothing, Nothing, 25D, -5D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                                   Nothing, Nothing, Nothing, Nothing)
        Dim loCopy As MsgRTDPositionUpdate = RoundTrip(loPosition)
        Assert.Equal("A1", loCopy.AccountID)
        Assert.Equal("ACC-001", loCopy.AccountNumber)
        Assert.Equal(3, loCopy.Buys)
        Assert.Equal(P(100.25D), loCopy.AverageOpenPrice.Value)
        Assert.Equal(25D, loCopy.UPL.Value)
        Assert.False(loCopy.DayUPL.HasValue)
        ' The class reports the rtdPositionUpdate type, the number the factory maps back to this
        ' class.
        Assert.Equal(MessageType.rtdPositionUpdate, loCopy.MessageType)

        Dim loDepth As New MsgRTDMarketDepth With {.MarketID = "M1"}
        Dim loBook As New MsgRTDMarketDepth.DepthData
        loBook.Bids.Add(New MsgRTDMarketDepth.DepthLine(P(99D), 4, 1, ImpliedPriceType.Original))
        loDepth.SetDepth(loBook)
        ' Only NetChange is set in the trade section, so LastTradePrice must come back as no
        ' value.
        loDepth.SetTrade(New MsgRTDMarketDepth.TradeData With {.NetChange = P(-1D)})
        Dim loDepthCopy As MsgRTDMarketDepth = RoundTrip(loDepth)
        Assert.Equal(4, loDepthCopy.GetDepth.Bids(0).Volume)
        Assert.Equal(P(-1D), loDepthCopy.GetTrade.NetChange.Value)
        Assert.False(loDepthCopy.GetTrade.LastTradePrice.HasValue)
    End Sub

    <Fact>
    Public Sub ArrayAndCompressedBatch_UnpackToTheMessagesSent()
        Dim loMessages As New List(Of Message) From {
            New MsgHeartbeat With {.TimeStamp = 123456789L},
            New MsgNotification With {.Text = "one"},
            New MsgAccountNotify With {.AccountID = "A1", .Text = "two"}}
        ' The array encodes three messages of different types; the copy gives them back by index
        ' in their original order.
        Dim loArray As MessageArray = RoundTrip(New MessageArray(loMessages))
        Assert.Equal(3, loArray.Count)
        Assert.Equal(123456789L, DirectCast(loArray(0), MsgHeartbeat).TimeStamp)
        Assert.Equal("two", DirectCast(loArray(2), MsgAccountNotify).Text)

        ' Compress returns the base Message type, so its type is checked before the cast to
        ' MsgCompressed.
        Dim loCompressed As Message = MsgCompressed.Compress(loMessages)
        Assert.Equal(MessageType.MsgCompressed, loCompressed.MessageType)
        Dim loUnpacked As MsgCompressed = RoundTrip(DirectCast(loCompressed, MsgCompressed))
        Dim loTexts As New List(Of String)
        For Each loChild As Message In loUnpacked.Message
            ' Only the plain notification passes this filter; the account notification carries
            ' text too but is not a MsgNotification, so the list holds just "one".
            If TypeOf loChild Is MsgNotification Then loTexts.Add(DirectCast(loChild, MsgNotification).Text)
        Next
        Assert.Equal({"one"}, loTexts)
        ' All three children come back, not only the one the filter picked.
        Assert.Equal(3, loUnpacked.Message.Count)
        ' A batch's type goes by the names the connections use.
        Assert.Equal(MessageType.MsgBatch, loArray.MessageType)
    End Sub

    ''' <summary>
    ''' One body is read at versions 5, 3 and 1 to show which fields each version reads.
    ''' </summary>
    <Fact>
    Public Sub OlderVersion_ReadsOnlyTheFieldsThatVersionHolds()
        Dim loPull As New MsgOrderPull2 With {.AccountID = "A1", .ATSRegulatoryID = "ATS", .RoutingOrder = True,
                                              .InstructionExtra = New Dictionary(Of String, String) From {{"K", "V"}}}
        loPull.Add().UniqueID = "ORDER-9"
        Dim lbData() As Byte = loPull.Bytes
        ' A newly built message encodes at version 5, the version the reads below compare against.
        Assert.Equal(CShort(5), loPull.MessageVersion)

        ' Read at its own version 5, the routing flag and the extra instructions are both present.
        Dim loV5 As MsgOrderPull2 = DirectCast(Message.GetMessageFromMessageType(MessageType.OrderPull2, 5, lbData), MsgOrderPull2)
        Assert.True(loV5.RoutingOrder)
        Assert.Equal("V", loV5.InstructionExtra("K"))

        Dim loV3 As MsgOrderPull2 = DirectCast(Message.GetMessageFromMessageType(MessageType.OrderPull2, 3, lbData), MsgOrderPull2)
        Assert.Equal(CShort(3), loV3.MessageVersion)
        Assert.Equal("A1", loV3.AccountID)
        Assert.Equal("ORDER-9", loV3(0).UniqueID)
        ' ATSRegulatoryID still decodes at version 3, while InstructionExtra and RoutingOrder stay
        ' at their defaults, an empty dictionary and False.
        Assert.Equal("ATS", loV3.ATSRegulatoryID)
        Assert.Empty(loV3.InstructionExtra)
        Assert.False(loV3.RoutingOrder)
        ' The received bytes are kept, so the message passes on as received, with its version.
        Assert.Same(lbData, loV3.Bytes)

        ' Version 1 with an empty body still constructs, and the unread string field reads as an
        ' empty string.
        Dim loV1 As New MsgExchangeRequest(1, New Byte() {})
        Assert.Equal("", loV1.UserID)
    End Sub

    ''' <summary>
    ''' Encoded bytes are produced once and reused until Unprepared is called.
    ''' </summary>
    <Fact>
    Public Sub Bytes_AreCachedUntilUnprepared()
        Dim loMsg As New MsgConnectionSettings With {.SessionID = "S1", .Application = Application.T4APIPlus}
        Dim lbFirst() As Byte = loMsg.Bytes
        loMsg.SessionID = "S2"
        ' Changing SessionID after reading Bytes does not re-encode: the same array instance comes
        ' back.
        Assert.Same(lbFirst, loMsg.Bytes)
        ' Unprepared drops the cached bytes, so the next read encodes the current fields and the
        ' copy sees S2.
        loMsg.Unprepared()
        Dim loCopy As MsgConnectionSettings = RoundTrip(loMsg)
        Assert.Equal("S2", loCopy.SessionID)
        Assert.Equal(Application.T4APIPlus, loCopy.Application)

        ' A message received at an older version and changed goes out at the latest version.
        Dim loPull As New MsgOrderPull2 With {.AccountID = "A1", .RoutingOrder = True}
        ' The version-5 bytes are read as version 3, so RoutingOrder is not taken from them.
        Dim loOld As New MsgOrderPull2(3, loPull.Bytes)
        loOld.RoutingOrder = True
        ' Unprepared drops the received bytes, so the clone is encoded from the current fields.
        loOld.Unprepared()
        Dim loClone As MsgBinaryClone = loOld.CreateBinaryClone()
        ' The clone is encoded at version 5, not at the version 3 it was read at, so the flag set
        ' above can travel.
        Assert.Equal(CShort(5), loClone.MessageVersion)
        Dim loResent As MsgOrderPull2 = DirectCast(Message.GetMessageFromMessageType(loClone.MessageType, loClone.MessageVersion, loClone.Bytes), MsgOrderPull2)
        Assert.True(loResent.RoutingOrder)
        Assert.Equal("A1", loResent.AccountID)
    End Sub

    <Fact>
    Public Sub Factory_UnknownTypeGivesNothing_AndXMLNamesTheFields()
        ' A type number the factory does not know gives Nothing rather than an exception.
        Assert.Null(Message.GetMessageFromMessageType(CShort(-5), CShort(1), New Byte() {}))
        Dim loXml As New Xml.XmlDocument
        ' The tag holds a "<", which ToXML must escape; unescaped, LoadXml would throw.
        loXml.LoadXml(New MsgOrderTag With {.UniqueID = "ORDER-1", .Tag = "a<b"}.ToXML)
        Assert.Equal("OrderTag", loXml.DocumentElement.Name)
        ' Reading the attribute back unescapes it to the original text.
        Assert.Equal("a<b", loXml.DocumentElement.Attributes("Tag").Value)
    End Sub

    ''' <summary>
    ''' Gateway messages in three wire forms: FIX tag=value text, a fixed-width binary logon, and a
    ''' binary market-data message written to a stream.
    ''' </summary>
    <Fact>
    Public Sub ExchangeGateways_FIXAndEurexETI_RoundTrip()
        ' FIX: text fields after the MsgType, the dialect as version, repeating groups.
        Dim loSettlement As New MsgFIXMarketSettlement With {.MessageVersion = FIXUtil.FixMessageVersion.Kalshi, .Symbol = "KXBTC", .SettlementPrice = "0.55", .SenderCompID = "T4"}
        loSettlement.Parties.Add(New FIXParty With {.PartyID = "P1", .PartyRole = "24"})
        loSettlement.Parties.Add(New FIXParty With {.PartyID = "P2", .PartyRole = "24", .LongQty = "3"})
        Dim lsText As String = Text.Encoding.ASCII.GetString(loSettlement.Bytes)
        ' FIX fields are separated by SOH, character 1, and the body begins at tag 49,
        ' SenderCompID in FIX.
        Assert.StartsWith("49=T4" & ChrW(1), lsText)
        ' The two parties form a repeating group: the value 2 sits just before the first party's
        ' ID P1.
        Assert.Contains(ChrW(1) & "20108=2" & ChrW(1) & "20109=P1" & ChrW(1), lsText)
        Dim loCopy As MsgFIXMarketSettlement = RoundTrip(loSettlement)
        Assert.Equal("KXBTC", loCopy.Symbol)
        Assert.Equal(2, loCopy.Parties.Count)
        Assert.Equal("P2", loCopy.Parties(1).PartyID)
        Assert.Equal("3", loCopy.Parties(1).LongQty)
        ' LongQty was set only on the second party; the first reads back as an empty string.
        Assert.Equal("", loCopy.Parties(0).LongQty)
        ' D is FIX's MsgType for a new single order.
        Assert.Equal("D", FIXUtil.MsgTypeToFIX(MessageType.FIXNewOrder))
        ' An order in the T4 dialect carries each tag once.
        Dim loOrder As New MsgFIXNewOrder With {.MessageVersion = FIXUtil.FixMessageVersion.T4, .SecurityDesc = "ES Z6"}
        ' SecurityDesc is FIX tag 107; split on SOH, the body must hold exactly one field starting
        ' "107=".
        Assert.Single(Text.Encoding.ASCII.GetString(loOrder.Bytes).Split(ChrW(1)).Where(Function(t) t.StartsWith("107=")))
        ' FIX's checksum is the byte sum modulo 256 in three digits: the bytes of 8=FIX.4.2 plus
        ' SOH sum to 543, and 543 - 512 = 31, written 031.
        Assert.Equal("031", FIXUtil.CalcChecksum("8=FIX.4.2" & ChrW(1)))

        ' The connection log gets a login's bytes with the secrets hidden.
        Dim loLogin As New MsgFIXLogin With {.Username = "u", .Password = "pw", .HeartBtInt = "30"}
        Dim lbScrubbed() As Byte = loLogin.GetScrubbedBytes(loLogin.Bytes)
        ' A login with a password gives a scrubbed array that is a different instance from the one
        ' sent.
        Assert.NotSame(loLogin.Bytes, lbScrubbed)
        Dim loScrubbed As New MsgFIXLogin(loLogin.MessageVersion, lbScrubbed)
        Assert.Equal("***", loScrubbed.Password)
        ' Only the password is masked; HeartBtInt reads back as sent.
        Assert.Equal("30", loScrubbed.HeartBtInt)
        Dim loPlain As New MsgFIXLogin With {.Username = "u"}
        ' With no password set there is nothing to hide, and the very same array is returned.
        Assert.Same(loPlain.Bytes, loPlain.GetScrubbedBytes(loPlain.Bytes))

        ' ETI: fixed-width little-endian fields; Nothing travels as the type's no-value.
        Dim loLogon As New MsgEurexETISessionLogon With {.MsgSeqNum = 7UI, .HeartBtInt = 30000UI, .Password = "secret", .ApplUsageOrders = "A"c}
        Dim loLogonCopy As MsgEurexETISessionLogon = RoundTrip(loLogon)
        Assert.Equal(7UI, loLogonCopy.MsgSeqNum.Value)
        Assert.Equal(30000UI, loLogonCopy.HeartBtInt.Value)
        ' PartyIDSessionID, SenderSubID and OrderRoutingIndicator were never set and must decode
        ' without a value, while the set fields come back equal.
        Assert.False(loLogonCopy.PartyIDSessionID.HasValue)
        Assert.False(loLogonCopy.SenderSubID.HasValue)
        Assert.Equal("secret", loLogonCopy.Password)
        Assert.Equal("A"c, loLogonCopy.ApplUsageOrders.Value)
        Assert.False(loLogonCopy.OrderRoutingIndicator.HasValue)
        ' The test pins which binary template number this message type maps to.
        Assert.Equal(10000, EurexETI.GetTemplateForMessageType(MessageType.EurexETISessionLogon))

        ' MIAX market data: the header and body read back as WriteBytes wrote them.
        Dim loStream As New IO.MemoryStream
        Dim loAdd As New MiaxAppMarketAddOrderMessage With {.Timestamp = New Date(2026, 1, 2, 3, 4, 5), .InstrumentId = 7UI, .OrderId = 9UL, .Price = 1.25D, .Size = 3UI}
        loAdd.WriteBytes(New IO.BinaryWriter(loStream))
        ' WriteBytes leaves the stream at its end; without rewinding, the reader would start there
        ' and run out of data.
        loStream.Position = 0
        ' This constructor reads header and body from the reader, taking MessageType from the
        ' header.
        Dim loAddCopy As New MiaxAppMarketAddOrderMessage(New IO.BinaryReader(loStream))
        Assert.Equal(Miax.App.Market.Types.MarketMessageType.AddOrderMessage, loAddCopy.MessageType)
        Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), loAddCopy.Timestamp)
        Assert.Equal(7UI, loAddCopy.InstrumentId)
        Assert.Equal(1.25D, loAddCopy.Price)
        Assert.Equal(3UI, loAddCopy.Size)
    End Sub

    <Fact>
    Public Sub FIXTagValue_TranslatesWithTheDictionary()
        Dim loTranslator As New FIXTagValue
        ' The dictionary defines tag 35 with a named value A and tag 34 with no value list.
        loTranslator.LoadDictionary("<fix><fields><field number=""35"" name=""MsgType"" type=""STRING""><value enum=""A"" description=""LOGON""/></field><field number=""34"" name=""MsgSeqNum"" type=""SEQNUM""/></fields></fix>", True)
        Assert.True(loTranslator.isDictionaryAvailable)
        ' This message uses "|" as its separator, and tag 9999 is not in the dictionary.
        Dim lsText As String = loTranslator.Translate("35=A|34=12|9999=x", True)
        ' A translated line reads "[name] tag = value", with the value's description in
        ' parentheses when the dictionary lists one.
        Assert.Contains("[MsgType] 35 = A (LOGON)", lsText)
        Assert.Contains("[MsgSeqNum] 34 = 12", lsText)
        ' The translator keeps the parsed message, so a tag's value can be read and set by number.
        Assert.Equal("12", loTranslator.FIXTagValue(34))
        loTranslator.FIXTagValue(34) = "13"
        ' Translate with no arguments renders the kept message, which now holds the value set
        ' above.
        Assert.Contains("[MsgSeqNum] 34 = 13", loTranslator.Translate())
        ' A file that is not a dictionary leaves the dictionary loaded before.
        loTranslator.LoadDictionary("<notfix/>", False)
        Assert.True(loTranslator.isDictionaryAvailable)
    End Sub

    <Fact>
    Public Sub EveryMessageClass_DecodesWhatItEncodes()
        ' Each class the factory knows is built with its defaults, encoded, decoded and encoded
        ' again: the bytes must match and the XML form must be well-formed.
        Dim loFailures As New List(Of String)
        ' Every concrete Message subclass in the message assembly is found by reflection, so a new
        ' message class is covered without being listed here.
        For Each loType As Type In GetType(Message).Assembly.GetTypes
            If loType.IsAbstract OrElse Not GetType(Message).IsAssignableFrom(loType) Then Continue For
            ' A class needs both the parameterless constructor used to build it and the (version,
            ' bytes) constructor used elsewhere in this file; classes lacking either are skipped.
            If loType.GetConstructor(Type.EmptyTypes) Is Nothing OrElse loType.GetConstructor({GetType(Short), GetType(Byte())}) Is Nothing Then Continue For
            ' The MIAX session requests take their padded text fields from the caller: unset, they
            ' cannot be built (MsgMiaxSesMBase.WritePaddedString).
            If {"MsgMiaxSesMGoodBye", "MsgMiaxSesMLoginRequest", "MsgMiaxSesMLogoutRequest"}.Contains(loType.Name) Then Continue For
            ' Failures are collected per class instead of asserting at once, so one broken class
            ' does not hide the rest.
            Try
                Dim loMessage As Message = DirectCast(Activator.CreateInstance(loType), Message)
                Dim lbFirst() As Byte = loMessage.Bytes
                Dim loCopy As Message = Message.GetMessageFromMessageType(CShort(loMessage.MessageType), loMessage.MessageVersion, lbFirst)
                ' Nothing or a different class means the factory maps this type number elsewhere;
                ' comparing bytes would be meaningless, so the class is reported and skipped.
                If loCopy Is Nothing OrElse loCopy.GetType IsNot loType Then
                    loFailures.Add(loType.Name & ": factory gives " & If(loCopy Is Nothing, "Nothing", loCopy.GetType.Name))
                    Continue For
                End If
                ' A decoded message keeps its received bytes, as the older-version test shows;
                ' Unprepared makes the copy encode from its fields, otherwise the comparison would
                ' pass trivially.
                loCopy.Unprepared()
                If Not lbFirst.SequenceEqual(loCopy.Bytes) Then loFailures.Add(loType.Name & ": bytes differ after a round trip")
                Dim loXml As New Xml.XmlDocument
                ' LoadXml throws on malformed XML, and the catch records that as this class's
                ' failure.
                loXml.LoadXml(loCopy.ToXML)
            Catch ex As Exception
                ' GetBaseException unwraps the TargetInvocationException that Activator throws
                ' around a constructor's exception, so the report names the real cause.
                loFailures.Add(loType.Name & ": " & ex.GetBaseException.Message)
            End Try
        Next
        ' All failures are listed together in one assertion message.
        Assert.Empty(loFailures)
    End Sub

End Class
