''' <summary>
''' Holds one new-order request as a flat set of string fields plus repeating groups, and converts
''' it between that object form, a tag-numbered byte layout and an XML attribute dump.
''' InitMessageData resets the fields to empty strings and the collections to new empty ones.
''' ParseTag then fills them one tag at a time, but only after the base class has declined the tag.
''' BuildMessageBytes picks one layout from MessageVersion and writes only the fields that layout
''' names. Several tags feed the same field, and one tag can land in different fields depending on
''' MessageVersion, so parsing and building are not mirror images.
''' </summary>
Public Class MsgFIXNewOrder
    Inherits MsgFIXBase

    ''' <summary>
    ''' Tag 1. ParseTag keeps it here for every MessageVersion except 38, which sends tag 1 into the
    ''' active Sides entry instead. The layouts that write a top-level tag 1 read this field, while
    ''' the layout with a side group writes each entry's own Account inside that group.
    ''' </summary>
    Public Account As String
    Public ClOrdID As String
    Public HandlInst As String
    Public ExecInst As String
    Public OrderQty As String
    Public OrdType As String
    Public Price As String
    Public SecurityID As String
    ''' <summary>
    ''' Tag 54. Under MessageVersion 38 an incoming 54 goes to the active Sides entry, so this field
    ''' stays empty for that version unless it is set in code. The side-group layout never writes
    ''' this field; it writes each entry's Side instead.
    ''' </summary>
    Public Side As String
    Public PositionEffect As String
    Public Symbol As String
    Public CFICode As String
    ''' <summary>
    ''' Repeating leg group. ParseTag sends tags 10004, 10000, 541 and 10001 to whatever entry
    ''' GetActive returns for that tag. One build layout writes a 10010 count followed by those four
    ''' tags per leg, and BuildMessageXML lets each leg add its own XML.
    ''' </summary>
    Public InstrumentLegs As GroupList(Of FIXInstrumentLeg)
    ''' <summary>
    ''' Tag 58. As with tags 1 and 54, MessageVersion 38 routes an incoming 58 to the active Sides
    ''' entry, and the side-group layout writes each entry's Text rather than this field.
    ''' </summary>
    Public Text As String
    Public TimeInForce As String
    Public TransactTime As String
    Public OpenClose As String
    Public StopPx As String
    Public SecurityDesc As String
    Public ClientID As String
    Public MinQty As String
    Public SecurityType As String
    Public CustomerOrFirm As String
    Public MaxShow As String
    Public ExpireDate As String
    ''' <summary>
    ''' Reached only from tag 9701 when MessageVersion is not 2; under version 2 the same tag fills
    ''' TradingCapacity instead. No build layout writes this field, but BuildMessageXML does save
    ''' it.
    ''' </summary>
    Public OmnibusAccount As String
    ''' <summary>
    ''' Three tags land here: 9208, 5002 and, outside MessageVersion 2, 9702. When more than one is
    ''' present the last one parsed wins, so 9208=A followed by 5002=B leaves B. Layouts write the
    ''' field back only as 9208 or as 9702.
    ''' </summary>
    Public CtiCode As String
    ''' <summary>
    ''' Filled from tag 9706 only when MessageVersion is not 2; version 2 sends 9706 to
    ''' ClientIDCode. It is saved to XML but written by no build layout.
    ''' </summary>
    Public FeeBilling As String
    ''' <summary>
    ''' Filled from tag 9707 outside MessageVersion 2, where version 2 sends the same tag to
    ''' MiFIDID. One layout writes it back as 9707.
    ''' </summary>
    Public GiveUpFirm As String
    Public CmtaGiveupCD As String
    Public PostExecutionAllocation As String
    Public CorrelationClOrdID As String
    Public OriginatorUserId As String
    Public ClearingAccount As String
    Public ClearingFirm As String
    ''' <summary>
    ''' Filled from tag 9195 and, for every MessageVersion except 38, from tag 6399; version 38
    ''' sends 6399 to the active Sides entry. Different layouts write it as 9195 or as 6399, so a
    ''' value read under one number can be sent under the other.
    ''' </summary>
    Public AccountCode As String
    Public CustomerAccountRefId As String
    Public ExecBroker As String
    Public MaxFloor As String
    Public ExDestination As String
    Public SecurityIDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public MaturityDate As String
    Public PutOrCall As String
    Public StrikePrice As String
    ''' <summary>
    ''' Tag 47 sets this field and OrderCapacity to the same value in one step, so after parsing the
    ''' two agree unless a later tag 528 overwrites OrderCapacity. Of the build layouts, one writes
    ''' tag 47 from Rule80A and another writes tag 47 from OrderCapacity.
    ''' </summary>
    Public Rule80A As String
    ''' <summary>
    ''' Besides tag 47, tag 528 fills this field, but only under MessageVersion 31. Under version 38
    ''' the same tag goes to the active Sides entry. One layout writes this field as 528 rather than
    ''' 47.
    ''' </summary>
    Public OrderCapacity As String
    Public CoveredOrUncovered As String
    Public DiscretionInst As String
    Public DiscretionOffset As String
    Public DiscretionMoveType As String
    Public DirectedFirm As String
    Public BrokerRoutingID As String
    Public ClearingOptionalData As String
    Public MultiLegPositionEffects As String
    Public MultilegCoveredOrUncovered As String
    Public MultilegStockClearingFirm As String
    ''' <summary>
    ''' Both tag 9321 and tag 526 store here, with the later one in the stream winning. One layout
    ''' writes it as 9321; two others write it as 526.
    ''' </summary>
    Public SecondaryClOrdID As String
    Public AuctionContingency As String
    Public AuctionID As String
    ''' <summary>
    ''' Tags 9465, 1724 and 5213 all store here. Each layout that sends the field writes back the
    ''' one number it uses: 9465, 5213 or 1724.
    ''' </summary>
    Public OrderOrigin As String
    Public ExtendedPriceType As String
    Public PriceType As String
    Public TradeInputSource As String
    Public TradeInputDevice As String
    Public CustOrderCapacity As String
    Public ClientInfo As String
    ''' <summary>
    ''' Tag 7443 lands here except under MessageVersion 38, where it goes to the active Sides entry.
    ''' One layout writes this field; the side-group layout writes each entry's own PostingAction.
    ''' </summary>
    Public PostingAction As String
    Public PostOrderIndicator As String
    Public ManualOrderIndicator As String
    Public AccountType As String
    Public ExpireTime As String
    Public MemoField As String
    Public Memo As String
    Public CustOrderHandlingInst As String
    Public SecurityExchange As String
    Public MarketSegmentID As String
    Public SimpleSecurityID As String
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As String
    Public PriceValidityCheckType As String
    Public TradingSessionSubID As String
    ''' <summary>
    ''' Fed by tags 1815, 10051 and 21051, and by 9701 when MessageVersion is 2; the last one parsed
    ''' wins. Layouts write it as 9701, 10051 or 21051.
    ''' </summary>
    Public TradingCapacity As String
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public TrailingDelta As String
    ''' <summary>
    ''' Tags 10101 and 5167 both store here. One layout writes it as 5167 and another as 10101, so
    ''' the tag number sent depends only on the chosen layout.
    ''' </summary>
    Public TriggerPrice As String
    Public TriggerStop As String
    Public TriggerStopTrail As String
    Public ActivationType As String
    Public ActivationValue As String
    ''' <summary>
    ''' Tags 7928, 9821 and 2362 all store here. Layouts write it as 9821, 7928 or 2362, each
    ''' choosing one number.
    ''' </summary>
    Public SelfMatchPreventionID As String
    ''' <summary>
    ''' Tags 8000 and 9822 both store here. One layout sends it as 9822 and two others as 8000.
    ''' </summary>
    Public SelfMatchPreventionInstruction As String
    Public OrdEntryType As String ' Entry Type
    ''' <summary>
    ''' Tag 21081 is split by MessageVersion: 38 stores it in NonExecCIID and any other version
    ''' stores it here. Two layouts each write tag 21081, one from this field and one from
    ''' NonExecCIID.
    ''' </summary>
    Public UserHandlingInstruction As String

    Public PreTradeAnonymity As String
    Public RiskReset As String
    Public CustomGroupID As String

    ''' <summary>
    ''' Party group shared by several layouts, each writing its own subset and order of 448, 447,
    ''' 452 and 2376 after a 453 count. ParseTag fills the active entry from those tags and discards
    ''' 453 itself, so the count that goes out is the list's Count and never a received value.
    ''' </summary>
    Public Parties As GroupList(Of FIXParty)
    ''' <summary>
    ''' Second party group, kept apart from Parties by its own tag numbers: 524, 525, 538 and 2384
    ''' on parse, with a 539 count on build. BuildMessageXML wraps these entries in their own
    ''' element.
    ''' </summary>
    Public NestedParties As GroupList(Of FIXParty)
    ''' <summary>
    ''' Allocation group. ParseTag trims every value it stores into an entry, and the 78 count is
    ''' ignored on parse and recomputed from Count on build.
    ''' </summary>
    Public Allocs As GroupList(Of FIXAlloc)
    ''' <summary>
    ''' Each incoming 336 is appended, so order is kept and duplicates are not merged. Layouts
    ''' differ: one writes a 386 count and every entry, another does so only when the list is
    ''' non-empty, and two send only the first entry with no count.
    ''' </summary>
    Public TradingSessions As List(Of String)
    ''' <summary>
    ''' Each incoming 577 is appended unless MessageVersion is 38, in which case it goes to the
    ''' active Sides entry. One layout writes these with a 576 count, and only when the list is
    ''' non-empty.
    ''' </summary>
    Public ClearingInstructions As List(Of String)
    ''' <summary>
    ''' Type/value pairs from tags 2594 and 2595; the 2593 count is discarded on parse and rebuilt
    ''' from Count by the two layouts that write it.
    ''' </summary>
    Public OrderAttributes As GroupList(Of FIXOrderAttribute)
    ''' <summary>
    ''' Side group. Under MessageVersion 38, tags 1, 54, 58, 7443, 528, 577 and 6399 are stored in
    ''' the active entry. Tags 9941, 21804 and 20021 are stored in the active entry for every
    ''' version.
    ''' </summary>
    Public Sides As GroupList(Of FIXSide)

    Public FrequentTraderID As String
    Public StpIdentifier As String
    Public StpFlagsValue As String
    ''' <summary>
    ''' Fed by tag 5004 and by tag 25004. BuildMessageXML saves this value under the attribute name
    ''' OperatorID rather than the field name.
    ''' </summary>
    Public OEOID As String
    Public CorrespondentFirmNumber As String
    Public CmtaFirmNumber As String
    Public SubAccount As String
    ''' <summary>
    ''' These fields, through DeferralIndicator, take alternative tag sets. For example,
    ''' DirectElectronicAccess comes from 9700, 10050 or 21017, InvestmentDecision from 9704, 10048
    ''' or 20053, ExecutionDecision from 9705, 10049 or 20128, and CommodityDerivIndicator from
    ''' 9703, 20023 or 20126. Each layout writes its own one of these numbers.
    ''' </summary>
    Public DirectElectronicAccess As String
    ''' <summary>
    ''' Filled only from tag 9702 under MessageVersion 2; other versions send that tag to CtiCode.
    ''' </summary>
    Public LiquidityProvision As String
    Public ClientBranchCountry As String
    Public CommodityDerivIndicator As String
    Public InvestmentDecision As String
    Public ExecutionDecision As String
    ''' <summary>
    ''' Filled from tag 20051 for any version and from tag 9706 under MessageVersion 2; other
    ''' versions send 9706 to FeeBilling.
    ''' </summary>
    Public ClientIDCode As String
    ''' <summary>
    ''' Filled only from tag 9707 under MessageVersion 2; other versions send that tag to
    ''' GiveUpFirm.
    ''' </summary>
    Public MiFIDID As String
    Public OrderRestrictions As String
    Public RFQPrice As String
    Public RFQQuantity As String
    Public NonExecutingBroker As String
    Public ExecutionDecisionAlgo As String
    Public InvestmentDecisionAlgo As String
    Public DeferralIndicator As String


    Public SettlmntTyp As String
    Public FutSettDate As String
    Public SymbolSfx As String
    Public CountryOfIssue As String
    Public Issuer As String
    Public LocateReqd As String
    Public CashOrderQty As String
    Public Currency As String
    Public ComplianceID As String
    Public IOIid As String
    Public QuoteID As String
    Public EffectiveTime As String
    Public Commission As String
    Public CommType As String
    Public ForexReq As String
    Public SettlCurrency As String
    Public PegDifference As String
    Public AccruedInterestAmt As String
    Public CustDirectedOrder As String
    Public SORIndicator As String
    Public SettlMethod As String

    Public ListID As String

    Public AbbreviatedPrice As String
    Public AvgPXIndicator As String
    Public AvgPxGroupID As String
    Public ClearingTradePriceType As String

    Public LastCapacity As String
    Public NonExecCIID As String
    Public EMM As String
    Public STPAggressorIndicator As String
    Public DisclosedQtyRandIndicator As String
    Public CancelOnDisconnectIndicator As String
    Public PegPriceType As String
    Public PegOffsetValuee As String
    Public DarkExecutionInstruction As String

    Public UndisclosedPrice As String
    Public DisplayQty As String
    Public UndisclosedIcebergType As String
    Public TriggeredStopTimeInForce As String

    Public QuoteReqID As String
    Public RFQAnswerIndicator As String
    Public RFQConfirmationIndicator As String
    Public ConditionalOrderFlag As String
    Public FRMARAMPLP As String

    Public TradingCollarDollarValue As String
    Public SelfTradePreventionType As String
    Public CancelOrderOnPause As String

    Public MaxExecutionCost As String

    Public Location As String
    Public SenderID As String

    Public DisplayRange As String
    Public ReplenishInst As String

    ''' <summary>
    ''' Used to compose an order in code. Unlike the other constructor it gives the base class no
    ''' version and no raw bytes, only the fixed message type and category.
    ''' </summary>
    Public Sub New()

        MyBase.New(MessageType.FIXNewOrder, MessageCategory.Order)

    End Sub

    ''' <summary>
    ''' Passes a caller-supplied version and raw bytes, together with the same fixed type and
    ''' category, to the base constructor.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16,
                pbData() As Byte)

        MyBase.New(MessageType.FIXNewOrder, MessageCategory.Order, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Resets the message to an empty order. BaseInitMessageData runs first so the base part is
    ''' reset before this class's fields. The eight collections are replaced with new empty
    ''' instances, which is what lets BuildMessageBytes, ParseTag and BuildMessageXML read Count and
    ''' loop over them without checking for Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        Call BaseInitMessageData()

        Allocs = New GroupList(Of FIXAlloc)
        Parties = New GroupList(Of FIXParty)
        NestedParties = New GroupList(Of FIXParty)
        Account = ""
        ClOrdID = ""
        HandlInst = ""
        ExecInst = ""
        OrderQty = ""
        OrdType = ""
        Price = ""
        SecurityID = ""
        Side = ""
        PositionEffect = ""
        Symbol = ""
        CFICode = ""
        InstrumentLegs = New GroupList(Of FIXInstrumentLeg)
        Text = ""
        TimeInForce = ""
        TransactTime = ""
        OpenClose = ""
        StopPx = ""
        SecurityDesc = ""
        ClientID = ""
        MinQty = ""
        SecurityType = ""
        CustomerOrFirm = ""
        MaxShow = ""
        ExpireDate = ""
        OmnibusAccount = ""
        CtiCode = ""
        FeeBilling = ""
        GiveUpFirm = ""
        CmtaGiveupCD = ""
        PostExecutionAllocation = ""
        CorrelationClOrdID = ""
        OriginatorUserId = ""
        ClearingAccount = ""
        ClearingFirm = ""
        AccountCode = ""
        CustomerAccountRefId = ""
        ExecBroker = ""
        MaxFloor = ""
        ExDestination = ""
        SecurityIDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        MaturityDate = ""
        PutOrCall = ""
        StrikePrice = ""
        Rule80A = ""
        OrderCapacity = ""
        CoveredOrUncovered = ""
        DiscretionInst = ""
        DiscretionOffset = ""
        DiscretionMoveType = ""
        DirectedFirm = ""
        BrokerRoutingID = ""
        ClearingOptionalData = ""
        MultiLegPositionEffects = ""
        MultilegCoveredOrUncovered = ""
        MultilegStockClearingFirm = ""
        SecondaryClOrdID = ""
        AuctionContingency = ""
        AuctionID = ""
        OrderOrigin = ""
        ExtendedPriceType = ""
        PriceType = ""
        TradeInputSource = ""
        TradeInputDevice = ""
        CustOrderCapacity = ""
        ClientInfo = ""
        PostingAction = ""
        PostOrderIndicator = ""
        ManualOrderIndicator = ""
        AccountType = ""
        ExpireTime = ""
        MemoField = ""
        Memo = ""
        CustOrderHandlingInst = ""
        SecurityExchange = ""
        MarketSegmentID = ""
        SimpleSecurityID = ""
        PartyIDTakeUpTradingFirm = ""
        PartyIDOrderOriginationFirm = ""
        PartyIDBeneficiary = ""
        ApplSeqIndicator = ""
        PriceValidityCheckType = ""
        TradingSessionSubID = ""
        TradingCapacity = ""
        RegulatoryText = ""
        FreeText1 = ""
        FreeText2 = ""
        FreeText3 = ""
        TrailingDelta = ""
        TriggerPrice = ""
        TriggerStop = ""
        TriggerStopTrail = ""
        ActivationType = ""
        ActivationValue = ""
        SelfMatchPreventionID = ""
        SelfMatchPreventionInstruction = ""
        OrdEntryType = ""
        UserHandlingInstruction = ""
        PreTradeAnonymity = ""

        TradingSessions = New List(Of String)
        ClearingInstructions = New List(Of String)
        OrderAttributes = New GroupList(Of FIXOrderAttribute)
        Sides = New GroupList(Of FIXSide)
        FrequentTraderID = ""

        StpIdentifier = ""
        StpFlagsValue = ""
        OEOID = ""
        CorrespondentFirmNumber = ""
        CmtaFirmNumber = ""
        SubAccount = ""

        DirectElectronicAccess = ""
        LiquidityProvision = ""
        ClientBranchCountry = ""
        CommodityDerivIndicator = ""
        InvestmentDecision = ""
        ExecutionDecision = ""
        ClientIDCode = ""
        MiFIDID = ""
        OrderRestrictions = ""
        RFQPrice = ""
        RFQQuantity = ""
        NonExecutingBroker = ""
        ExecutionDecisionAlgo = ""
        InvestmentDecisionAlgo = ""
        DeferralIndicator = ""
        RiskReset = ""
        CustomGroupID = ""

        SettlmntTyp = ""
        FutSettDate = ""
        SymbolSfx = ""
        CountryOfIssue = ""
        Issuer = ""
        LocateReqd = ""
        CashOrderQty = ""
        Currency = ""
        ComplianceID = ""
        IOIid = ""
        QuoteID = ""
        EffectiveTime = ""
        Commission = ""
        CommType = ""
        ForexReq = ""
        SettlCurrency = ""
        PegDifference = ""
        AccruedInterestAmt = ""
        CustDirectedOrder = ""
        SORIndicator = ""
        SettlMethod = ""

        ListID = ""

        AbbreviatedPrice = ""
        AvgPXIndicator = ""
        AvgPxGroupID = ""
        ClearingTradePriceType = ""

        LastCapacity = ""
        NonExecCIID = ""
        EMM = ""
        STPAggressorIndicator = ""
        DisclosedQtyRandIndicator = ""
        CancelOnDisconnectIndicator = ""
        PegPriceType = ""
        PegOffsetValuee = ""
        DarkExecutionInstruction = ""

        UndisclosedPrice = ""
        DisplayQty = ""
        UndisclosedIcebergType = ""
        TriggeredStopTimeInForce = ""

        QuoteReqID = ""
        RFQAnswerIndicator = ""
        RFQConfirmationIndicator = ""
        ConditionalOrderFlag = ""
        FRMARAMPLP = ""

        TradingCollarDollarValue = ""

        Location = ""
        SenderID = ""

        SelfTradePreventionType = ""
        CancelOrderOnPause = ""

        MaxExecutionCost = ""

        DisplayRange = ""
        ReplenishInst = ""

    End Sub

    ''' <summary>
    ''' Produces the outgoing bytes. The base part is appended first, then the tags of exactly one
    ''' layout in that layout's order, and the whole text is ASCII-encoded. Each Case reads only the
    ''' fields its layout uses, so a field set on the object but not named in the chosen Case is
    ''' left out without any error.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim bMessage As New System.Text.StringBuilder

        Call bMessage.Append(BaseBuildMessage())

        ' MessageVersion is cast to the layout enum and matched once. There is no Case Else, so a
        ' version that matches no branch yields the base part alone, with no order tags.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)

            ' This layout writes TradingCapacity, LiquidityProvision, ClientIDCode and MiFIDID as
            ' 9701, 9702, 9706 and 9707. ParseTag reads those four tags back into the same fields
            ' only when MessageVersion is 2; under any other version they fill OmnibusAccount,
            ' CtiCode, FeeBilling and GiveUpFirm.
            Case FIXUtil.FixMessageVersion.ICE


                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "109", ClientID, False)
                Call AddTag(bMessage, "9139", OriginatorUserId, False)
                Call AddTag(bMessage, "21", HandlInst, False)
                Call AddTag(bMessage, "18", ExecInst)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "167", SecurityType)
                Call AddTag(bMessage, "201", PutOrCall)
                Call AddTag(bMessage, "202", StrikePrice)
                Call AddTag(bMessage, "1031", CustOrderHandlingInst)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "210", MaxShow)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "423", PriceType)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "77", OpenClose)
                Call AddTag(bMessage, "59", TimeInForce)
                Call AddTag(bMessage, "432", ExpireDate)
                ' The allocation group is written only when there is at least one entry. Its count
                ' goes out as tag 78, followed by four tags per entry in a fixed order. Two
                ' allocations, for example, give 78=2 followed by 209, 9196, 79 and 80 twice, nine
                ' tags in all.
                If Allocs.Count > 0 Then

                    Call AddTag(bMessage, "78", Allocs.Count, False)
                    For Each oAlloc As FIXAlloc In Allocs

                        Call AddTag(bMessage, "209", oAlloc.AllocHandlInst, False)
                        Call AddTag(bMessage, "9196", oAlloc.GiveUpClearingFirm, False)
                        Call AddTag(bMessage, "79", oAlloc.AllocAccount, False)
                        Call AddTag(bMessage, "80", oAlloc.AllocQty, False)

                    Next

                End If
                Call AddTag(bMessage, "440", ClearingAccount)
                Call AddTag(bMessage, "439", ClearingFirm)
                Call AddTag(bMessage, "9121", MemoField)
                Call AddTag(bMessage, "9195", AccountCode)
                Call AddTag(bMessage, "9208", CtiCode)
                Call AddTag(bMessage, "9207", CustomerAccountRefId)
                Call AddTag(bMessage, "9700", DirectElectronicAccess)
                Call AddTag(bMessage, "9701", TradingCapacity)
                Call AddTag(bMessage, "9702", LiquidityProvision)
                Call AddTag(bMessage, "9703", CommodityDerivIndicator)
                Call AddTag(bMessage, "9704", InvestmentDecision)
                Call AddTag(bMessage, "9705", ExecutionDecision)
                Call AddTag(bMessage, "9706", ClientIDCode)
                Call AddTag(bMessage, "9707", MiFIDID)
                Call AddTag(bMessage, "1028", ManualOrderIndicator)
                Call AddTag(bMessage, "9821", SelfMatchPreventionID)
                Call AddTag(bMessage, "9822", SelfMatchPreventionInstruction)

            ' This layout writes CtiCode as 9702 and GiveUpFirm as 9707, which matches ParseTag's
            ' mapping for versions other than 2, and it is the only layout that writes Memo and
            ' the average-price fields.
            Case FIXUtil.FixMessageVersion.CME

                Call AddTag(bMessage, "1", Account, False)
                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "21", HandlInst, False)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "48", SecurityID)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "58", Text)
                Call AddTag(bMessage, "59", TimeInForce)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "77", OpenClose)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "107", SecurityDesc, False)
                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "167", SecurityType, False)
                Call AddTag(bMessage, "204", CustomerOrFirm, False)
                Call AddTag(bMessage, "210", MaxShow)
                Call AddTag(bMessage, "432", ExpireDate)
                Call AddTag(bMessage, "9702", CtiCode, False)
                Call AddTag(bMessage, "9707", GiveUpFirm)
                Call AddTag(bMessage, "9708", CmtaGiveupCD)
                Call AddTag(bMessage, "9710", PostExecutionAllocation)
                Call AddTag(bMessage, "9717", CorrelationClOrdID, False)
                Call AddTag(bMessage, "1028", ManualOrderIndicator, False)

                ' Only the account of each allocation is sent here. Three allocations give 78=3
                ' followed by three 79 tags; their handling instruction, clearing firm and
                ' quantity are not part of this layout.
                If Allocs.Count > 0 Then
                    Call AddTag(bMessage, "78", Allocs.Count, False)
                    For Each oAlloc As FIXAlloc In Allocs
                        Call AddTag(bMessage, "79", oAlloc.AllocAccount, False)
                    Next
                End If
                Call AddTag(bMessage, "1031", CustOrderHandlingInst)
                Call AddTag(bMessage, "7928", SelfMatchPreventionID)
                Call AddTag(bMessage, "8000", SelfMatchPreventionInstruction)
                Call AddTag(bMessage, "1091", PreTradeAnonymity)
                Call AddTag(bMessage, "5149", Memo)

                Call AddTag(bMessage, "819", AvgPXIndicator)
                Call AddTag(bMessage, "1731", AvgPxGroupID)
                Call AddTag(bMessage, "1598", ClearingTradePriceType)

            ' Parties here go out in the order 448, 452, 447 per entry and only when the list is
            ' non-empty. The leg group and the MiFID-style fields use this layout's own numbering:
            ' 10048 to 10052 and 20023.
            Case FIXUtil.FixMessageVersion.LME

                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "21", HandlInst, False)

                If Parties.Count > 0 Then

                    Call AddTag(bMessage, "453", Parties.Count, False)
                    For Each oParty As FIXParty In Parties

                        Call AddTag(bMessage, "448", oParty.PartyID, False)
                        Call AddTag(bMessage, "452", oParty.PartyRole, False)
                        Call AddTag(bMessage, "447", oParty.PartyIDSource)

                    Next

                End If
                Call AddTag(bMessage, "18", ExecInst)
                Call AddTag(bMessage, "111", MaxFloor)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "461", CFICode, False)
                ' Unlike the party group above, the leg count is written even when InstrumentLegs
                ' is empty, giving 10010 with a count of 0 and no leg tags. Each leg then adds
                ' 10004, 10000, 541 and 10001 in that order, so two legs add eight tags after the
                ' count.
                Call AddTag(bMessage, "10010", InstrumentLegs.Count, False)
                For Each oLeg As FIXInstrumentLeg In InstrumentLegs

                    Call AddTag(bMessage, "10004", oLeg.PromptType, False)
                    Call AddTag(bMessage, "10000", oLeg.MaturityRollingPrompt, True)
                    Call AddTag(bMessage, "541", oLeg.MaturityDate)
                    Call AddTag(bMessage, "10001", oLeg.MaturityAveragePrompt)

                Next
                Call AddTag(bMessage, "202", StrikePrice)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "60", TransactTime)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "529", OrderRestrictions)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price, False)
                Call AddTag(bMessage, "5474", AbbreviatedPrice)
                Call AddTag(bMessage, "59", TimeInForce)
                Call AddTag(bMessage, "126", ExpireTime)
                Call AddTag(bMessage, "432", ExpireDate)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "58", Text)
                Call AddTag(bMessage, "389", DiscretionOffset)
                Call AddTag(bMessage, "841", DiscretionMoveType)
                Call AddTag(bMessage, "10048", InvestmentDecision)
                Call AddTag(bMessage, "10049", ExecutionDecision)
                Call AddTag(bMessage, "10050", DirectElectronicAccess)
                Call AddTag(bMessage, "10051", TradingCapacity)
                Call AddTag(bMessage, "10052", ClientBranchCountry)
                Call AddTag(bMessage, "20023", CommodityDerivIndicator)
                Call AddTag(bMessage, "581", AccountType)


            ' Parties here carry only 448 and 452 per entry, with no 447, and the group is written
            ' only when non-empty. This is the only layout that writes PostOrderIndicator as 5003.
            Case FIXUtil.FixMessageVersion.NADEX

                Call AddTag(bMessage, "11", ClOrdID, False)

                If Parties.Count > 0 Then

                    Call AddTag(bMessage, "453", Parties.Count, False)
                    For Each oParty As FIXParty In Parties

                        Call AddTag(bMessage, "448", oParty.PartyID, False)
                        Call AddTag(bMessage, "452", oParty.PartyRole, False)

                    Next

                End If
                Call AddTag(bMessage, "581", AccountType)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price, False)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "59", TimeInForce, False)
                Call AddTag(bMessage, "126", ExpireTime)
                Call AddTag(bMessage, "582", CustOrderCapacity)
                Call AddTag(bMessage, "5003", PostOrderIndicator)

            ' This layout has the most layout-specific numbers, 5941 through 21097, and sends
            ' Rule80A rather than OrderCapacity as tag 47.
            Case FIXUtil.FixMessageVersion.CBOE

                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "109", ClientID)
                Call AddTag(bMessage, "76", ExecBroker, False)
                Call AddTag(bMessage, "1", Account)
                Call AddTag(bMessage, "21", HandlInst, False)
                Call AddTag(bMessage, "18", ExecInst)
                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "111", MaxFloor)
                Call AddTag(bMessage, "100", ExDestination)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "48", SecurityID)
                Call AddTag(bMessage, "22", SecurityIDSource)
                Call AddTag(bMessage, "167", SecurityType, False)
                Call AddTag(bMessage, "200", MaturityMonthYear)
                Call AddTag(bMessage, "205", MaturityDay)
                Call AddTag(bMessage, "201", PutOrCall)
                Call AddTag(bMessage, "202", StrikePrice)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "59", TimeInForce)
                Call AddTag(bMessage, "47", Rule80A)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "77", OpenClose)
                Call AddTag(bMessage, "203", CoveredOrUncovered)
                Call AddTag(bMessage, "204", CustomerOrFirm)
                ' The session count is written whatever the list holds. Two sessions give 386=2
                ' then two 336 tags, and an empty list still writes 386 with a count of 0.
                Call AddTag(bMessage, "386", TradingSessions.Count, False)
                For Each oSession As String In TradingSessions
                    Call AddTag(bMessage, "336", oSession, False)
                Next
                Call AddTag(bMessage, "388", DiscretionInst)
                Call AddTag(bMessage, "389", DiscretionOffset)
                Call AddTag(bMessage, "439", ClearingFirm)
                Call AddTag(bMessage, "440", ClearingAccount)
                Call AddTag(bMessage, "5167", TriggerPrice)
                Call AddTag(bMessage, "5941", DirectedFirm)
                Call AddTag(bMessage, "6818", BrokerRoutingID)
                Call AddTag(bMessage, "9324", ClearingOptionalData)
                Call AddTag(bMessage, "9370", MultiLegPositionEffects)
                Call AddTag(bMessage, "9371", MultilegCoveredOrUncovered)
                Call AddTag(bMessage, "9372", MultilegStockClearingFirm)
                Call AddTag(bMessage, "9321", SecondaryClOrdID)
                Call AddTag(bMessage, "9384", AuctionContingency)
                Call AddTag(bMessage, "9385", AuctionID)
                Call AddTag(bMessage, "9465", OrderOrigin)
                Call AddTag(bMessage, "9469", ExtendedPriceType)
                Call AddTag(bMessage, "21080", OrdEntryType)
                Call AddTag(bMessage, "21081", UserHandlingInstruction)
                Call AddTag(bMessage, "21097", FrequentTraderID)

            ' Only this layout opens with tag 97, taken from PossResend rather than from an order
            ' field, and it writes OrderCapacity as tag 47.
            Case FIXUtil.FixMessageVersion.CFEBats
                Call AddTag(bMessage, "97", PossResend)
                Call AddTag(bMessage, "1", Account, False)
                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "167", SecurityType, False)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "200", MaturityMonthYear)
                Call AddTag(bMessage, "205", MaturityDay)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "38", OrderQty, False)

                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "47", OrderCapacity, False)
                Call AddTag(bMessage, "59", TimeInForce)

                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "77", OpenClose)
                Call AddTag(bMessage, "7692", RiskReset)
                Call AddTag(bMessage, "7928", SelfMatchPreventionID)
                Call AddTag(bMessage, "439", ClearingFirm)
                Call AddTag(bMessage, "440", ClearingAccount)
                Call AddTag(bMessage, "7699", CustomGroupID)
                Call AddTag(bMessage, "9702", CtiCode, False)
                Call AddTag(bMessage, "1028", ManualOrderIndicator, False)
                Call AddTag(bMessage, "1031", CustOrderHandlingInst, False)
                Call AddTag(bMessage, "25004", OEOID, False)
                Call AddTag(bMessage, "21097", FrequentTraderID, False)

            ' Order here differs from the others: timestamp and price type come straight after the
            ' order ID, and instrument identity is sent only as 22 and 48, with no symbol.
            Case FIXUtil.FixMessageVersion.LiffeUTP

                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "423", PriceType, False)
                Call AddTag(bMessage, "44", Price, True)
                Call AddTag(bMessage, "99", StopPx, True)
                Call AddTag(bMessage, "432", ExpireDate, True)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "110", MinQty, True)
                ' Only the first session is sent, with no 386 count. A list holding "A" and "B"
                ' sends 336=A alone, while parsing that output back gives a one-entry list.
                If TradingSessions.Count > 0 Then
                    Call AddTag(bMessage, "336", TradingSessions(0), False)
                End If
                Call AddTag(bMessage, "526", SecondaryClOrdID)
                Call AddTag(bMessage, "22", SecurityIDSource, False)
                Call AddTag(bMessage, "48", SecurityID, False)
                Call AddTag(bMessage, "1", Account, True)
                Call AddTag(bMessage, "578", TradeInputSource)
                Call AddTag(bMessage, "579", TradeInputDevice)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "59", TimeInForce, False)
                Call AddTag(bMessage, "5213", OrderOrigin)
                ' Clearing instructions go out as a 576 count then one 577 per entry, only when
                ' the list is non-empty. This layout reads the list; ParseTag fills it only
                ' outside MessageVersion 38.
                If ClearingInstructions.Count > 0 Then
                    Call AddTag(bMessage, "576", ClearingInstructions.Count, False)
                    For Each oInstruction As String In ClearingInstructions
                        Call AddTag(bMessage, "577", oInstruction, False)
                    Next
                End If
                Call AddTag(bMessage, "6399", AccountCode)
                Call AddTag(bMessage, "582", CustOrderCapacity)
                Call AddTag(bMessage, "5789", ClientInfo)
                ' Parties here go out as 448, 447, 452 per entry, which is a different order from
                ' the layouts above, and only when the list is non-empty.
                If Parties.Count > 0 Then

                    Call AddTag(bMessage, "453", Parties.Count, False)
                    For Each oParty As FIXParty In Parties

                        Call AddTag(bMessage, "448", oParty.PartyID, False)
                        Call AddTag(bMessage, "447", oParty.PartyIDSource, False)
                        Call AddTag(bMessage, "452", oParty.PartyRole, False)

                    Next

                End If
                Call AddTag(bMessage, "7443", PostingAction)
                Call AddTag(bMessage, "20051", ClientIDCode)
                Call AddTag(bMessage, "20128", ExecutionDecision)
                Call AddTag(bMessage, "20053", InvestmentDecision)
                Call AddTag(bMessage, "20054", NonExecutingBroker)
                Call AddTag(bMessage, "21017", DirectElectronicAccess)
                Call AddTag(bMessage, "20074", ExecutionDecisionAlgo)
                Call AddTag(bMessage, "20077", InvestmentDecisionAlgo)
                Call AddTag(bMessage, "20075", DeferralIndicator)
                Call AddTag(bMessage, "20126", CommodityDerivIndicator)
                Call AddTag(bMessage, "21051", TradingCapacity)

            ' The widest layout. Sessions, parties and order attributes are each written only when
            ' their list is non-empty, and it is the only layout that sends the settlement and
            ' commission fields.
            Case FIXUtil.FixMessageVersion.Fidessa

                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "1", Account)
                Call AddTag(bMessage, "63", SettlmntTyp)
                Call AddTag(bMessage, "64", FutSettDate)
                Call AddTag(bMessage, "21", HandlInst)
                Call AddTag(bMessage, "18", ExecInst)
                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "111", MaxFloor)
                Call AddTag(bMessage, "100", ExDestination)
                If TradingSessions.Count > 0 Then
                    Call AddTag(bMessage, "386", TradingSessions.Count, False)
                    For Each oSession As String In TradingSessions
                        Call AddTag(bMessage, "336", oSession, False)
                    Next
                End If

                Call AddTag(bMessage, "55", Symbol, True)
                Call AddTag(bMessage, "65", SymbolSfx)
                Call AddTag(bMessage, "48", SecurityID)
                Call AddTag(bMessage, "22", SecurityIDSource)
                Call AddTag(bMessage, "461", CFICode)
                Call AddTag(bMessage, "200", MaturityMonthYear)
                Call AddTag(bMessage, "541", MaturityDate)
                Call AddTag(bMessage, "470", CountryOfIssue)
                Call AddTag(bMessage, "202", StrikePrice)
                Call AddTag(bMessage, "207", SecurityExchange)
                Call AddTag(bMessage, "106", Issuer)
                Call AddTag(bMessage, "107", SecurityDesc)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "114", LocateReqd)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "38", OrderQty)
                Call AddTag(bMessage, "152", CashOrderQty)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "423", PriceType)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "15", Currency)
                Call AddTag(bMessage, "376", ComplianceID)
                Call AddTag(bMessage, "23", IOIid)
                Call AddTag(bMessage, "117", QuoteID)
                Call AddTag(bMessage, "59", TimeInForce)
                Call AddTag(bMessage, "168", EffectiveTime)
                Call AddTag(bMessage, "432", ExpireDate)
                Call AddTag(bMessage, "126", ExpireTime)
                Call AddTag(bMessage, "12", Commission)
                Call AddTag(bMessage, "13", CommType)
                Call AddTag(bMessage, "528", OrderCapacity)
                Call AddTag(bMessage, "121", ForexReq)
                Call AddTag(bMessage, "120", SettlCurrency)
                Call AddTag(bMessage, "58", Text)
                Call AddTag(bMessage, "77", PositionEffect)
                Call AddTag(bMessage, "203", CoveredOrUncovered)
                Call AddTag(bMessage, "204", CustomerOrFirm)
                Call AddTag(bMessage, "211", PegDifference)
                Call AddTag(bMessage, "388", DiscretionInst)
                Call AddTag(bMessage, "389", DiscretionOffset)
                Call AddTag(bMessage, "159", AccruedInterestAmt)
                Call AddTag(bMessage, "1029", CustDirectedOrder)
                If Parties.Count > 0 Then

                    Call AddTag(bMessage, "453", Parties.Count, False)
                    For Each oParty As FIXParty In Parties

                        Call AddTag(bMessage, "448", oParty.PartyID, False)
                        Call AddTag(bMessage, "447", oParty.PartyIDSource, False)
                        Call AddTag(bMessage, "452", oParty.PartyRole, False)

                    Next

                End If
                ' Each order attribute contributes a 2594/2595 pair after the 2593 count. Two
                ' attributes, for example, give 2593=2 followed by four tags.
                If OrderAttributes.Count > 0 Then

                    Call AddTag(bMessage, "2593", OrderAttributes.Count, False)
                    For Each oAttribute As FIXOrderAttribute In OrderAttributes

                        Call AddTag(bMessage, "2594", oAttribute.OrderAttributeType, False)
                        Call AddTag(bMessage, "2595", oAttribute.OrderAttributeValue, False)

                    Next

                End If
                Call AddTag(bMessage, "7116", SORIndicator)
                Call AddTag(bMessage, "1193", SettlMethod)
                Call AddTag(bMessage, "1028", ManualOrderIndicator)
                Call AddTag(bMessage, "66", ListID)

            ' This layout starts with 60 before 11 and identifies the instrument only by 48 and
            ' 22. It sends the offset for tag 211 from PegOffsetValuee.
            Case FIXUtil.FixMessageVersion.EuronextOptiq

                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "11", ClOrdID, False)

                Call AddTag(bMessage, "48", SecurityID, False)
                Call AddTag(bMessage, "22", SecurityIDSource, False)
                Call AddTag(bMessage, "20020", EMM, False)
                Call AddTag(bMessage, "44", Price, True)

                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "59", TimeInForce, False)

                ' As in the earlier single-session layout, only the first session is sent and no
                ' 386 count precedes it.
                If TradingSessions.Count > 0 Then
                    Call AddTag(bMessage, "336", TradingSessions(0), True)
                End If

                Call AddTag(bMessage, "29", LastCapacity, False)
                Call AddTag(bMessage, "21081", NonExecCIID)

                ' The party count is written even with an empty list, giving 453 with a count of
                ' 0, and each entry adds four tags including 2376. Two parties therefore give
                ' 453=2 followed by eight tags.
                Call AddTag(bMessage, "453", Parties.Count, False)
                For Each oParty As FIXParty In Parties
                    Call AddTag(bMessage, "448", oParty.PartyID, False)
                    Call AddTag(bMessage, "447", oParty.PartyIDSource, False)
                    Call AddTag(bMessage, "452", oParty.PartyRole, False)
                    Call AddTag(bMessage, "2376", oParty.PartyRoleQualifier, False)
                Next

                Call AddTag(bMessage, "21015", STPAggressorIndicator)
                Call AddTag(bMessage, "21016", DisclosedQtyRandIndicator)
                Call AddTag(bMessage, "21018", CancelOnDisconnectIndicator, False)
                Call AddTag(bMessage, "1094", PegPriceType)
                Call AddTag(bMessage, "211", PegOffsetValuee)
                Call AddTag(bMessage, "20052", DarkExecutionInstruction)

                Call AddTag(bMessage, "1724", OrderOrigin)

                If OrderAttributes.Count > 0 Then

                    Call AddTag(bMessage, "2593", OrderAttributes.Count, False)
                    For Each oAttribute As FIXOrderAttribute In OrderAttributes

                        Call AddTag(bMessage, "2594", oAttribute.OrderAttributeType, False)
                        Call AddTag(bMessage, "2595", oAttribute.OrderAttributeValue, False)

                    Next

                End If
                Call AddTag(bMessage, "2362", SelfMatchPreventionID)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "20004", UndisclosedPrice)
                Call AddTag(bMessage, "1138", DisplayQty)
                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "126", ExpireTime)
                Call AddTag(bMessage, "432", ExpireDate)
                Call AddTag(bMessage, "20005", UndisclosedIcebergType)
                Call AddTag(bMessage, "20175", TriggeredStopTimeInForce)
                Call AddTag(bMessage, "131", QuoteReqID)
                Call AddTag(bMessage, "21037", RFQAnswerIndicator)
                Call AddTag(bMessage, "21038", RFQConfirmationIndicator)
                Call AddTag(bMessage, "21800", ConditionalOrderFlag)
                Call AddTag(bMessage, "21801", FRMARAMPLP)
                Call AddTag(bMessage, "23", IOIid)

                ' Side group: a 552 count, then ten tags per side starting with 54. Two sides give
                ' 552=2 followed by twenty tags. Under MessageVersion 38, ParseTag reads tags 1,
                ' 54, 58, 7443, 528, 577 and 6399 into the same group.
                If Sides.Count > 0 Then

                    Call AddTag(bMessage, "552", Sides.Count, False)
                    For Each oSide As FIXSide In Sides

                        Call AddTag(bMessage, "54", oSide.Side, False)
                        Call AddTag(bMessage, "577", oSide.ClearingInstruction)
                        Call AddTag(bMessage, "58", oSide.Text)
                        Call AddTag(bMessage, "1", oSide.Account)
                        Call AddTag(bMessage, "6399", oSide.AccountCode, False)
                        Call AddTag(bMessage, "20021", oSide.LPRole)
                        Call AddTag(bMessage, "9941", oSide.TechnicalOrdType)
                        Call AddTag(bMessage, "7443", oSide.PostingAction)
                        Call AddTag(bMessage, "21804", oSide.LongClientID)
                        Call AddTag(bMessage, "528", oSide.OrderCapacity)

                    Next

                End If

                ' Nested parties use their own numbers, 524, 525, 538 and 2384, after a 539 count,
                ' and are written only when the list is non-empty.
                If NestedParties.Count > 0 Then

                    Call AddTag(bMessage, "539", NestedParties.Count, False)
                    For Each oNestedParty As FIXParty In NestedParties

                        Call AddTag(bMessage, "524", oNestedParty.PartyID, False)
                        Call AddTag(bMessage, "525", oNestedParty.PartyIDSource, False)
                        Call AddTag(bMessage, "538", oNestedParty.PartyRole, False)
                        Call AddTag(bMessage, "2384", oNestedParty.PartyRoleQualifier, False)

                    Next

                End If

            ' The only layout that writes SenderID and Location, and the trailing and activation
            ' fields numbered 10100 to 10105. It writes ExecInst last.
            Case FIXUtil.FixMessageVersion.T4

                Call AddTag(bMessage, "1", Account, False)
                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "48", SecurityID, False)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "207", SecurityExchange, False)
                Call AddTag(bMessage, "107", SecurityDesc)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "210", MaxShow)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "201", PutOrCall)
                Call AddTag(bMessage, "202", StrikePrice)
                Call AddTag(bMessage, "200", MaturityMonthYear)
                Call AddTag(bMessage, "59", TimeInForce, False)
                Call AddTag(bMessage, "432", ExpireDate)
                Call AddTag(bMessage, "167", SecurityType, False)
                Call AddTag(bMessage, "21", HandlInst, False)
                Call AddTag(bMessage, "58", Text)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "77", OpenClose)
                Call AddTag(bMessage, "204", CustomerOrFirm)
                Call AddTag(bMessage, "1028", ManualOrderIndicator)
                Call AddTag(bMessage, "2362", SelfMatchPreventionID)
                Call AddTag(bMessage, "8000", SelfMatchPreventionInstruction)
                Call AddTag(bMessage, "5392", SenderID)
                Call AddTag(bMessage, "9537", Location)
                Call AddTag(bMessage, "10100", TrailingDelta)
                Call AddTag(bMessage, "10101", TriggerPrice)
                Call AddTag(bMessage, "10102", ActivationType)
                Call AddTag(bMessage, "10103", ActivationValue)
                Call AddTag(bMessage, "10104", TriggerStop)
                Call AddTag(bMessage, "10105", TriggerStopTrail)
                Call AddTag(bMessage, "18", ExecInst)

            ' Sends tags in a plain ascending numeric order, and is the only layout that writes
            ' DisplayRange, ReplenishInst and TradingCollarDollarValue.
            Case FIXUtil.FixMessageVersion.MIAX

                Call AddTag(bMessage, "1", Account, False)
                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "58", Text)
                Call AddTag(bMessage, "59", TimeInForce, False)
                Call AddTag(bMessage, "60", TransactTime, False)
                Call AddTag(bMessage, "77", OpenClose)
                Call AddTag(bMessage, "99", StopPx)
                Call AddTag(bMessage, "110", MinQty)
                Call AddTag(bMessage, "111", MaxFloor)
                Call AddTag(bMessage, "204", CustomerOrFirm, False)
                Call AddTag(bMessage, "432", ExpireDate)
                Call AddTag(bMessage, "1028", ManualOrderIndicator, False)
                Call AddTag(bMessage, "1031", CustOrderHandlingInst, False)
                Call AddTag(bMessage, "1598", ClearingTradePriceType)
                Call AddTag(bMessage, "7699", CustomGroupID)
                Call AddTag(bMessage, "7928", SelfMatchPreventionID)
                Call AddTag(bMessage, "8020", DisplayRange)
                Call AddTag(bMessage, "8021", ReplenishInst)
                Call AddTag(bMessage, "9478", TradingCollarDollarValue)
                Call AddTag(bMessage, "9702", CtiCode, False)

            Case FIXUtil.FixMessageVersion.Kalshi

                Call AddTag(bMessage, "11", ClOrdID, False)
                Call AddTag(bMessage, "18", ExecInst)
                Call AddTag(bMessage, "38", OrderQty, False)
                Call AddTag(bMessage, "40", OrdType, False)
                Call AddTag(bMessage, "44", Price, False)
                Call AddTag(bMessage, "54", Side, False)
                Call AddTag(bMessage, "55", Symbol, False)
                Call AddTag(bMessage, "100", ExDestination)
                Call AddTag(bMessage, "59", TimeInForce)
                Call AddTag(bMessage, "126", ExpireTime)

                ' The count is written before the If, so an order with no parties still sends 453
                ' with a count of 0. The If guards only the 448/452 pairs.
                Call AddTag(bMessage, "453", Parties.Count, False)
                If Parties.Count > 0 Then
                    For Each oParty As FIXParty In Parties
                        Call AddTag(bMessage, "448", oParty.PartyID, False)
                        Call AddTag(bMessage, "452", oParty.PartyRole, False)
                    Next
                End If

                Call AddTag(bMessage, "526", SecondaryClOrdID)
                Call AddTag(bMessage, "2964", SelfTradePreventionType)
                Call AddTag(bMessage, "21006", CancelOrderOnPause)
                Call AddTag(bMessage, "21009", MaxExecutionCost)

        End Select

        ' Encoding.ASCII turns any character outside the ASCII range into '?', so non-ASCII text
        ' in a field is sent altered rather than rejected.
        Return System.Text.Encoding.ASCII.GetBytes(bMessage.ToString)

    End Function

    ''' <summary>
    ''' Stores one received tag into this message and reports whether the tag was recognised, either
    ''' here or by the base class. Values are stored as received, except allocation values, which
    ''' are trimmed. Group members go to the entry GetActive returns for the tag number, and group
    ''' count tags are accepted but discarded.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer,
                                        psValue As String) As Boolean

        Dim bResult As Boolean

        ' The base class gets the tag first. Any tag number it handles never reaches the Select
        ' below, even if a Case here exists for it.
        If MyBase.ParseTag(piTag, psValue) Then

            bResult = True

        Else

            ' Starts as True so that every listed Case counts as handled, including the empty
            ' ones; only Case Else turns it False.
            bResult = True

            Select Case piTag

                ' The version-38 split used for tags 1, 54, 58, 7443, 577, 6399 and 528 sends the
                ' value to the Sides entry GetActive returns for this tag number, rather than to
                ' the top-level field.
                Case 1

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).Account = psValue

                    Else

                        Account = psValue

                    End If

                Case 11 : ClOrdID = psValue
                Case 21 : HandlInst = psValue
                Case 18 : ExecInst = psValue
                Case 29 : LastCapacity = psValue
                Case 38 : OrderQty = psValue
                Case 40 : OrdType = psValue
                Case 44 : Price = psValue
                Case 5474 : AbbreviatedPrice = psValue
                Case 48 : SecurityID = psValue
                ' Case 552 has an empty body, and VB Select Case does not fall through, so the
                ' side count is consumed and discarded here instead of reaching the tag 54 branch.
                ' Counts sent out on build are always rebuilt from the list's Count.
                Case 552
                Case 54

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).Side = psValue

                    Else

                        Side = psValue

                    End If

                Case 55 : Symbol = psValue
                Case 461 : CFICode = psValue

                ' The leg count is dropped in the same way; each following leg tag is stored on
                ' the entry GetActive returns for that tag number.
                Case 10010

                Case 10004

                    InstrumentLegs.GetActive(piTag).PromptType = psValue

                Case 10000

                    InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue

                Case 541

                    InstrumentLegs.GetActive(piTag).MaturityDate = psValue

                Case 10001

                    InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue

                Case 58

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).Text = psValue

                    Else

                        Text = psValue

                    End If

                Case 59 : TimeInForce = psValue
                Case 60 : TransactTime = psValue
                Case 77 : OpenClose = psValue
                Case 99 : StopPx = psValue
                Case 107 : SecurityDesc = psValue
                Case 109 : ClientID = psValue
                Case 110 : MinQty = psValue
                Case 167 : SecurityType = psValue
                Case 204 : CustomerOrFirm = psValue
                Case 210 : MaxShow = psValue
                Case 423 : PriceType = psValue
                Case 432 : ExpireDate = psValue
                ' 9208 is one of three tags that store into CtiCode; see also 9702 below and 5002
                ' further down.
                Case 9208 : CtiCode = psValue
                Case 9211 : RFQQuantity = psValue
                Case 9214 : RFQPrice = psValue
                Case 9700 : DirectElectronicAccess = psValue
                ' Tags 9701, 9702, 9706 and 9707 each choose their field by MessageVersion.
                ' Version 2 gives TradingCapacity, LiquidityProvision, ClientIDCode and MiFIDID;
                ' any other version gives OmnibusAccount, CtiCode, FeeBilling and GiveUpFirm.
                Case 9701

                    If MessageVersion = 2 Then

                        TradingCapacity = psValue

                    Else

                        OmnibusAccount = psValue

                    End If

                Case 9702

                    If MessageVersion = 2 Then

                        LiquidityProvision = psValue

                    Else

                        CtiCode = psValue

                    End If

                Case 9703 : CommodityDerivIndicator = psValue
                Case 9704 : InvestmentDecision = psValue
                Case 9705 : ExecutionDecision = psValue
                Case 9706

                    If MessageVersion = 2 Then

                        ClientIDCode = psValue

                    Else

                        FeeBilling = psValue

                    End If

                Case 9707

                    If MessageVersion = 2 Then

                        MiFIDID = psValue

                    Else

                        GiveUpFirm = psValue

                    End If



                Case 9708 : CmtaGiveupCD = psValue
                Case 9710 : PostExecutionAllocation = psValue
                Case 9717 : CorrelationClOrdID = psValue

                Case 9139 : OriginatorUserId = psValue
                Case 440 : ClearingAccount = psValue
                Case 439 : ClearingFirm = psValue
                Case 9195 : AccountCode = psValue

                Case 9207 : CustomerAccountRefId = psValue
                ' Unlike the version-38 tags, 9941, 21804 and 20021 go to the active Sides entry
                ' whatever the version.
                Case 9941 : Sides.GetActive(piTag).TechnicalOrdType = psValue

                Case 7443

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).PostingAction = psValue

                    Else

                        PostingAction = psValue

                    End If

                Case 21804 : Sides.GetActive(piTag).LongClientID = psValue

                ' Tag 528 goes to the active Sides entry under version 38 and to OrderCapacity
                ' under version 31. For other versions nothing is stored, yet the tag still counts
                ' as handled because bResult is already True.
                Case 528

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).OrderCapacity = psValue

                    ElseIf MessageVersion = 31 Then

                        OrderCapacity = psValue

                    End If

                ' The allocation count is discarded; each of 79, 209, 9196 and 80 updates the
                ' entry GetActive returns.
                Case 78

                Case 79

                    ' Allocation values are the only ones ParseTag trims, so leading or trailing
                    ' spaces in tags 79, 209, 9196 and 80 are dropped while every other tag keeps
                    ' its value exactly as received.
                    Allocs.GetActive(piTag).AllocAccount = Trim(psValue)

                Case 209

                    Allocs.GetActive(piTag).AllocHandlInst = Trim(psValue)

                Case 9196

                    Allocs.GetActive(piTag).GiveUpClearingFirm = Trim(psValue)

                Case 80

                    Allocs.GetActive(piTag).AllocQty = Trim(psValue)

                ' The party count is discarded. Tags 448, 447, 452 and 2376 fill the entry
                ' GetActive returns, and BuildMessageBytes later recomputes 453 from
                ' Parties.Count.
                Case 453

                Case 448

                    Parties.GetActive(piTag).PartyID = psValue

                Case 447

                    Parties.GetActive(piTag).PartyIDSource = psValue

                Case 452

                    Parties.GetActive(piTag).PartyRole = psValue

                Case 2376

                    Parties.GetActive(piTag).PartyRoleQualifier = psValue

                ' Nested-party count, discarded like the other group counts; 524, 525, 538 and
                ' 2384 fill NestedParties entries.
                Case 539

                Case 524

                    NestedParties.GetActive(piTag).PartyID = psValue

                Case 525

                    NestedParties.GetActive(piTag).PartyIDSource = psValue

                Case 538

                    NestedParties.GetActive(piTag).PartyRole = psValue

                Case 2384
                    NestedParties.GetActive(piTag).PartyRoleQualifier = psValue

                ' Order-attribute count, discarded; 2594 and 2595 fill OrderAttributes entries.
                Case 2593

                Case 2594

                    OrderAttributes.GetActive(piTag).OrderAttributeType = psValue

                Case 2595

                    OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue


                Case 76 : ExecBroker = psValue

                Case 111 : MaxFloor = psValue
                Case 100 : ExDestination = psValue
                Case 22 : SecurityIDSource = psValue
                Case 200 : MaturityMonthYear = psValue
                Case 205 : MaturityDay = psValue
                Case 201 : PutOrCall = psValue
                Case 202 : StrikePrice = psValue

                ' One tag feeds two fields, so a parsed 47 later goes out as 47 from either
                ' Rule80A or OrderCapacity, depending on the layout. A later 528 under version 31
                ' can still change OrderCapacity alone.
                Case 47

                    Rule80A = psValue

                    OrderCapacity = psValue

                Case 203 : CoveredOrUncovered = psValue
                Case 388 : DiscretionInst = psValue
                Case 389 : DiscretionOffset = psValue
                Case 841 : DiscretionMoveType = psValue
                Case 5941 : DirectedFirm = psValue
                Case 6818 : BrokerRoutingID = psValue

                ' Session count, discarded; the list's length after parsing is simply the number
                ' of 336 tags received.
                Case 386

                ' Every 336 is appended, including repeats. Receiving 336=X twice leaves a
                ' two-entry list, and a layout that writes all sessions sends both back.
                Case 336

                    TradingSessions.Add(psValue)

                Case 9324 : ClearingOptionalData = psValue
                Case 9370 : MultiLegPositionEffects = psValue
                Case 9371 : MultilegCoveredOrUncovered = psValue
                Case 9372 : MultilegStockClearingFirm = psValue

                ' Either tag fills the same field, so if both arrive the later one wins.
                Case 9321, 526
                    SecondaryClOrdID = psValue

                Case 9384 : AuctionContingency = psValue
                Case 9385 : AuctionID = psValue

                ' Three alternative numbers for one field; whichever arrives last is kept.
                Case 9465, 1724, 5213
                    OrderOrigin = psValue

                Case 9469 : ExtendedPriceType = psValue

                ' Clearing-instruction count, discarded like the other group counts.
                Case 576

                ' Outside version 38 each 577 is appended to ClearingInstructions, with repeats
                ' kept, rather than overwriting a single value.
                Case 577

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).ClearingInstruction = psValue

                    Else

                        ClearingInstructions.Add(psValue)

                    End If

                ' Version 38 stores 6399 on the active Sides entry; other versions overwrite
                ' AccountCode, which tag 9195 also feeds.
                Case 6399

                    If MessageVersion = 38 Then

                        Sides.GetActive(piTag).AccountCode = psValue

                    Else

                        AccountCode = psValue

                    End If

                Case 5003 : PostOrderIndicator = psValue
                Case 1028 : ManualOrderIndicator = psValue
                Case 581 : AccountType = psValue
                Case 582 : CustOrderCapacity = psValue
                Case 126 : ExpireTime = psValue
                Case 9121 : MemoField = psValue
                Case 1031 : CustOrderHandlingInst = psValue
                Case 207 : SecurityExchange = psValue
                Case 5789 : ClientInfo = psValue
                Case 1300 : MarketSegmentID = psValue

                Case 30048 : SimpleSecurityID = psValue
                Case 20021 : Sides.GetActive(piTag).LPRole = psValue
                Case 20096 : PartyIDTakeUpTradingFirm = psValue

                Case 20013 : PartyIDOrderOriginationFirm = psValue

                Case 20020 : EMM = psValue
                Case 20032 : PartyIDBeneficiary = psValue
                Case 28703 : ApplSeqIndicator = psValue
                Case 28710 : PriceValidityCheckType = psValue
                Case 625 : TradingSessionSubID = psValue
                Case 1815 : TradingCapacity = psValue
                Case 25015 : RegulatoryText = psValue
                Case 25007 : FreeText1 = psValue
                Case 25008 : FreeText2 = psValue
                Case 25009 : FreeText3 = psValue
                Case 10100 : TrailingDelta = psValue
                Case 10101 : TriggerPrice = psValue
                ' 5167 and 10101 both store into TriggerPrice, so a message carrying both keeps
                ' the later value.
                Case 5167 : TriggerPrice = psValue
                Case 10102 : ActivationType = psValue
                Case 10103 : ActivationValue = psValue
                Case 10104 : TriggerStop = psValue
                Case 10105 : TriggerStopTrail = psValue

                ' 7928, 9821 and, in the separate Case below, 2362 all store into
                ' SelfMatchPreventionID, with the later value winning.
                Case 7928, 9821
                    SelfMatchPreventionID = psValue

                Case 2362
                    SelfMatchPreventionID = psValue

                Case 8000, 9822
                    SelfMatchPreventionInstruction = psValue

                Case 21080 : OrdEntryType = psValue

                ' Version 38 keeps 21081 as NonExecCIID; any other version keeps it as
                ' UserHandlingInstruction. The two fields never both come from one message.
                Case 21081

                    If MessageVersion = 38 Then

                        NonExecCIID = psValue

                    Else

                        UserHandlingInstruction = psValue

                    End If

                Case 21097 : FrequentTraderID = psValue
                Case 1091 : PreTradeAnonymity = psValue
                Case 5000 : StpIdentifier = psValue
                Case 5001 : StpFlagsValue = psValue
                ' Third source for CtiCode after 9208 and 9702, with the later tag in the stream
                ' winning.
                Case 5002 : CtiCode = psValue
                Case 5004 : OEOID = psValue
                Case 5109 : CorrespondentFirmNumber = psValue
                Case 5439 : CmtaFirmNumber = psValue
                Case 5440 : SubAccount = psValue

                Case 529 : OrderRestrictions = psValue

                ' These numbers are alternatives to 9700 to 9705, so the same field can be filled
                ' from more than one numbering in a single message, with the later tag winning.
                Case 10048 : InvestmentDecision = psValue
                Case 10049 : ExecutionDecision = psValue
                Case 10050 : DirectElectronicAccess = psValue
                Case 10051 : TradingCapacity = psValue
                Case 10052 : ClientBranchCountry = psValue
                Case 20023 : CommodityDerivIndicator = psValue
                Case 20051 : ClientIDCode = psValue
                Case 20128 : ExecutionDecision = psValue
                Case 20053 : InvestmentDecision = psValue
                Case 20054 : NonExecutingBroker = psValue
                Case 21017 : DirectElectronicAccess = psValue
                Case 20074 : ExecutionDecisionAlgo = psValue
                Case 20077 : InvestmentDecisionAlgo = psValue
                Case 20075 : DeferralIndicator = psValue
                Case 20126 : CommodityDerivIndicator = psValue
                Case 21051 : TradingCapacity = psValue

                Case 7692 : RiskReset = psValue
                Case 7699 : CustomGroupID = psValue

                Case 25004 : OEOID = psValue

                Case 63 : SettlmntTyp = psValue
                Case 64 : FutSettDate = psValue
                Case 65 : SymbolSfx = psValue
                Case 470 : CountryOfIssue = psValue
                Case 106 : Issuer = psValue
                Case 114 : LocateReqd = psValue
                Case 152 : CashOrderQty = psValue
                Case 15 : Currency = psValue
                Case 376 : ComplianceID = psValue
                Case 23 : IOIid = psValue
                Case 117 : QuoteID = psValue
                Case 168 : EffectiveTime = psValue
                Case 12 : Commission = psValue
                Case 13 : CommType = psValue
                Case 121 : ForexReq = psValue
                Case 120 : SettlCurrency = psValue
                ' Tag 211 is written as PegOffsetValuee by the Euronext layout and as
                ' PegDifference by the Fidessa layout. Version 38 picks PegOffsetValuee.
                Case 211

                    If MessageVersion = 38 Then

                        PegOffsetValuee = psValue

                    Else

                        PegDifference = psValue

                    End If

                Case 159 : AccruedInterestAmt = psValue
                Case 1029 : CustDirectedOrder = psValue
                Case 7116 : SORIndicator = psValue
                Case 1193 : SettlMethod = psValue
                Case 66 : ListID = psValue

                Case 5149 : Memo = psValue
                Case 819 : AvgPXIndicator = psValue
                Case 1731 : AvgPxGroupID = psValue
                Case 1598 : ClearingTradePriceType = psValue

                Case 21015 : STPAggressorIndicator = psValue
                Case 21016 : DisclosedQtyRandIndicator = psValue
                Case 21018 : CancelOnDisconnectIndicator = psValue
                Case 1094 : PegPriceType = psValue
                Case 211 : PegOffsetValuee = psValue
                Case 20052 : DarkExecutionInstruction = psValue

                Case 20004 : UndisclosedPrice = psValue
                Case 1138 : DisplayQty = psValue
                Case 20005 : UndisclosedIcebergType = psValue
                Case 20175 : TriggeredStopTimeInForce = psValue

                Case 131 : QuoteReqID = psValue
                Case 21037 : RFQAnswerIndicator = psValue
                Case 21038 : RFQConfirmationIndicator = psValue
                Case 21800 : ConditionalOrderFlag = psValue
                Case 21801 : FRMARAMPLP = psValue
                Case 9478 : TradingCollarDollarValue = psValue
                Case 2964 : SelfTradePreventionType = psValue
                Case 21006 : CancelOrderOnPause = psValue
                Case 21009 : MaxExecutionCost = psValue

                Case 9537 : Location = psValue
                Case 5392 : SenderID = psValue

                Case 8020 : DisplayRange = psValue
                Case 8021 : ReplenishInst = psValue

                ' Anything not matched above is reported as not handled, and no field changes.
                Case Else

                    bResult = False

            End Select

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Saves the whole object as one element: base attributes first, then the fields as attributes,
    ''' with each group entry adding its own XML through AddMessageXML. Nothing here depends on
    ''' MessageVersion, so the result holds fields that no byte layout would send.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oMessage As Xml.XmlNode
        ' The element is named from MessageType.ToString and appended to the document, so the
        ' later AppendChild calls on it have an owner document to create nodes from.
        oMessage = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        Call oXMLDoc.AppendChild(oMessage)
        ' Base attributes are written before any field, so a field whose attribute name matched a
        ' base one would be the later SaveAttribute on the same node.
        Call SaveBaseAttributes(oMessage)

        Call XMLUtil.SaveAttribute(oMessage, "Account", Account, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClOrdID", ClOrdID, False)
        Call XMLUtil.SaveAttribute(oMessage, "HandlInst", HandlInst, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExecInst", ExecInst, False)
        Call XMLUtil.SaveAttribute(oMessage, "OrderQty", OrderQty, False)
        Call XMLUtil.SaveAttribute(oMessage, "OrdType", OrdType, False)
        Call XMLUtil.SaveAttribute(oMessage, "Price", Price, False)
        Call XMLUtil.SaveAttribute(oMessage, "AbbreviatedPrice", AbbreviatedPrice, False)
        Call XMLUtil.SaveAttribute(oMessage, "SecurityID", SecurityID, False)
        Call XMLUtil.SaveAttribute(oMessage, "Side", Side, False)
        Call XMLUtil.SaveAttribute(oMessage, "PositionEffect", PositionEffect, False)
        Call XMLUtil.SaveAttribute(oMessage, "Symbol", Symbol, False)
        Call XMLUtil.SaveAttribute(oMessage, "SecurityExchange", SecurityExchange, False)
        Call XMLUtil.SaveAttribute(oMessage, "CFICode", CFICode, False)

        ' Each leg adds its own XML to the message node; the leg class decides the shape.
        For Each oLeg As FIXInstrumentLeg In InstrumentLegs

            Call oLeg.AddMessageXML(oMessage)

        Next

        Call XMLUtil.SaveAttribute(oMessage, "Text", Text, False)
        Call XMLUtil.SaveAttribute(oMessage, "TimeInForce", TimeInForce, False)
        Call XMLUtil.SaveAttribute(oMessage, "TransactTime", TransactTime, False)
        Call XMLUtil.SaveAttribute(oMessage, "OpenClose", OpenClose, False)
        Call XMLUtil.SaveAttribute(oMessage, "StopPx", StopPx, False)
        Call XMLUtil.SaveAttribute(oMessage, "SecurityDesc", SecurityDesc, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClientID", ClientID, False)
        Call XMLUtil.SaveAttribute(oMessage, "MinQty", MinQty, False)
        Call XMLUtil.SaveAttribute(oMessage, "SecurityType", SecurityType, False)
        Call XMLUtil.SaveAttribute(oMessage, "CustomerOrFirm", CustomerOrFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "MaxShow", MaxShow, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExpireDate", ExpireDate, False)
        Call XMLUtil.SaveAttribute(oMessage, "OmnibusAccount", OmnibusAccount, False)
        Call XMLUtil.SaveAttribute(oMessage, "CtiCode", CtiCode, False)
        Call XMLUtil.SaveAttribute(oMessage, "FeeBilling", FeeBilling, False)
        Call XMLUtil.SaveAttribute(oMessage, "GiveUpFirm", GiveUpFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "CmtaGiveupCD", CmtaGiveupCD, False)
        Call XMLUtil.SaveAttribute(oMessage, "PostExecutionAllocation", PostExecutionAllocation, False)
        Call XMLUtil.SaveAttribute(oMessage, "CorrelationClOrdID", CorrelationClOrdID, False)
        Call XMLUtil.SaveAttribute(oMessage, "OriginatorUserId", OriginatorUserId, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClearingAccount", ClearingAccount, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClearingFirm", ClearingFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "AccountCode", AccountCode, False)
        Call XMLUtil.SaveAttribute(oMessage, "CustomerAccountRefId", CustomerAccountRefId, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExecBroker", ExecBroker, False)
        Call XMLUtil.SaveAttribute(oMessage, "MaxFloor", MaxFloor, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExDestination", ExDestination, False)
        Call XMLUtil.SaveAttribute(oMessage, "SecurityIDSource", SecurityIDSource, False)
        Call XMLUtil.SaveAttribute(oMessage, "MaturityMonthYear", MaturityMonthYear, False)
        Call XMLUtil.SaveAttribute(oMessage, "MaturityDay", MaturityDay, False)
        Call XMLUtil.SaveAttribute(oMessage, "MaturityDate", MaturityDate, False)
        Call XMLUtil.SaveAttribute(oMessage, "PutOrCall", PutOrCall, False)
        Call XMLUtil.SaveAttribute(oMessage, "StrikePrice", StrikePrice, False)
        Call XMLUtil.SaveAttribute(oMessage, "Rule80A", Rule80A, False)
        Call XMLUtil.SaveAttribute(oMessage, "OrderCapacity", OrderCapacity, False)
        Call XMLUtil.SaveAttribute(oMessage, "CoveredOrUncovered", CoveredOrUncovered, False)
        Call XMLUtil.SaveAttribute(oMessage, "DiscretionInst", DiscretionInst, False)
        Call XMLUtil.SaveAttribute(oMessage, "DiscretionOffset", DiscretionOffset, False)
        Call XMLUtil.SaveAttribute(oMessage, "DiscretionMoveType", DiscretionMoveType, False)
        Call XMLUtil.SaveAttribute(oMessage, "DirectedFirm", DirectedFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "BrokerRoutingID", BrokerRoutingID, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClearingOptionalData", ClearingOptionalData, False)
        Call XMLUtil.SaveAttribute(oMessage, "MultiLegPositionEffects", MultiLegPositionEffects, False)
        Call XMLUtil.SaveAttribute(oMessage, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered, False)
        Call XMLUtil.SaveAttribute(oMessage, "MultilegStockClearingFirm", MultilegStockClearingFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "SecondaryClOrdID", SecondaryClOrdID, False)
        Call XMLUtil.SaveAttribute(oMessage, "AuctionContingency", AuctionContingency, False)
        Call XMLUtil.SaveAttribute(oMessage, "AuctionID", AuctionID, False)
        Call XMLUtil.SaveAttribute(oMessage, "OrderOrigin", OrderOrigin, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExtendedPriceType", ExtendedPriceType, False)
        Call XMLUtil.SaveAttribute(oMessage, "PriceType", PriceType, False)
        Call XMLUtil.SaveAttribute(oMessage, "TradeInputSource", TradeInputSource, False)
        Call XMLUtil.SaveAttribute(oMessage, "TradeInputDevice", TradeInputDevice, False)
        Call XMLUtil.SaveAttribute(oMessage, "CustOrderCapacity", CustOrderCapacity, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClientInfo", ClientInfo, False)
        Call XMLUtil.SaveAttribute(oMessage, "PostingAction", PostingAction, False)
        Call XMLUtil.SaveAttribute(oMessage, "PostOrderIndicator", PostOrderIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "ManualOrderIndicator", ManualOrderIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "AccountType", AccountType, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExpireTime", ExpireTime, False)
        Call XMLUtil.SaveAttribute(oMessage, "MemoField", MemoField, False)
        Call XMLUtil.SaveAttribute(oMessage, "MarketSegmentID", MarketSegmentID, False)
        Call XMLUtil.SaveAttribute(oMessage, "SimpleSecurityID", SimpleSecurityID, False)
        Call XMLUtil.SaveAttribute(oMessage, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm, False)
        Call XMLUtil.SaveAttribute(oMessage, "PartyIDBeneficiary", PartyIDBeneficiary, False)
        Call XMLUtil.SaveAttribute(oMessage, "ApplSeqIndicator", ApplSeqIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "PriceValidityCheckType", PriceValidityCheckType, False)
        Call XMLUtil.SaveAttribute(oMessage, "TradingSessionSubID", TradingSessionSubID, False)
        Call XMLUtil.SaveAttribute(oMessage, "TradingCapacity", TradingCapacity, False)
        Call XMLUtil.SaveAttribute(oMessage, "RegulatoryText", RegulatoryText, False)
        Call XMLUtil.SaveAttribute(oMessage, "FreeText1", FreeText1, False)
        Call XMLUtil.SaveAttribute(oMessage, "FreeText2", FreeText2, False)
        Call XMLUtil.SaveAttribute(oMessage, "FreeText3", FreeText3, False)
        Call XMLUtil.SaveAttribute(oMessage, "TrailingDelta", TrailingDelta, False)
        Call XMLUtil.SaveAttribute(oMessage, "TriggerPrice", TriggerPrice, False)
        Call XMLUtil.SaveAttribute(oMessage, "TriggerStop", TriggerStop, False)
        Call XMLUtil.SaveAttribute(oMessage, "TriggerStopTrail", TriggerStopTrail, False)
        Call XMLUtil.SaveAttribute(oMessage, "ActivationType", ActivationType, False)
        Call XMLUtil.SaveAttribute(oMessage, "ActivationValue", ActivationValue, False)
        Call XMLUtil.SaveAttribute(oMessage, "SelfMatchPreventionID", SelfMatchPreventionID, False)
        Call XMLUtil.SaveAttribute(oMessage, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction, False)
        Call XMLUtil.SaveAttribute(oMessage, "OrdEntryType", OrdEntryType, False)
        Call XMLUtil.SaveAttribute(oMessage, "UserHandlingInstruction", UserHandlingInstruction, False)
        Call XMLUtil.SaveAttribute(oMessage, "StpIdentifier", StpIdentifier, False)
        Call XMLUtil.SaveAttribute(oMessage, "StpFlagsValue", StpFlagsValue, False)
        ' OEOID is the one field saved under a different attribute name, OperatorID, so a reader
        ' of this XML must look for that name.
        Call XMLUtil.SaveAttribute(oMessage, "OperatorID", OEOID, False)
        Call XMLUtil.SaveAttribute(oMessage, "CorrespondentFirmNumber", CorrespondentFirmNumber, False)
        Call XMLUtil.SaveAttribute(oMessage, "CmtaFirmNumber", CmtaFirmNumber, False)
        Call XMLUtil.SaveAttribute(oMessage, "SubAccount", SubAccount, False)

        ' Allocations and parties are added straight to the message node, whereas nested parties
        ' below get a wrapper element.
        For Each oAlloc As FIXAlloc In Allocs

            Call oAlloc.AddMessageXML(oMessage)

        Next

        For Each oParty As FIXParty In Parties

            Call oParty.AddMessageXML(oMessage)

        Next

        ' The NestedPartyIDs wrapper exists only when there is at least one nested party, so its
        ' absence means an empty list rather than an empty wrapper.
        If NestedParties.Count > 0 Then

            Dim oNestedPartiesNode As System.Xml.XmlNode

            oNestedPartiesNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "NestedPartyIDs", "")

            Call oMessage.AppendChild(oNestedPartiesNode)

            For Each oNestedParty As FIXParty In NestedParties

                Call oNestedParty.AddMessageXML(oNestedPartiesNode)

            Next

        End If
        For Each oAttribute As FIXOrderAttribute In OrderAttributes

            Call oAttribute.AddMessageXML(oMessage)

        Next
        For Each oSide As FIXSide In Sides

            Call oSide.AddMessageXML(oMessage)

        Next

        ' Each session gets its own TradingSessions element holding one TradingSession attribute.
        ' Two sessions give two sibling elements, not one element with two values.
        For Each sSession As String In TradingSessions

            Dim oSessionNode As System.Xml.XmlNode

            oSessionNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "TradingSessions", "")

            Call oMessage.AppendChild(oSessionNode)

            Call XMLUtil.SaveAttribute(oSessionNode, "TradingSession", sSession)

        Next
        ' Clearing instructions follow the same one-element-per-entry pattern, under the element
        ' name ClearingInstructions.
        For Each sInstr As String In ClearingInstructions

            Dim oClearinInstructionNode As System.Xml.XmlNode

            oClearinInstructionNode = oXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "ClearingInstructions", "")

            Call oMessage.AppendChild(oClearinInstructionNode)

            Call XMLUtil.SaveAttribute(oClearinInstructionNode, "ClearingInstruction", sInstr)

        Next
        Call XMLUtil.SaveAttribute(oMessage, "CustOrderHandlingInst", CustOrderHandlingInst, False)
        Call XMLUtil.SaveAttribute(oMessage, "PreTradeAnonymity", PreTradeAnonymity, False)
        Call XMLUtil.SaveAttribute(oMessage, "FrequentTraderID", FrequentTraderID, False)

        Call XMLUtil.SaveAttribute(oMessage, "DirectElectronicAccess", DirectElectronicAccess, False)
        Call XMLUtil.SaveAttribute(oMessage, "LiquidityProvision", LiquidityProvision, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClientBranchCountry", ClientBranchCountry, False)
        Call XMLUtil.SaveAttribute(oMessage, "CommodityDerivIndicator", CommodityDerivIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "InvestmentDecision", InvestmentDecision, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExecutionDecision", ExecutionDecision, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClientIDCode", ClientIDCode, False)
        Call XMLUtil.SaveAttribute(oMessage, "MiFIDID", MiFIDID, False)
        Call XMLUtil.SaveAttribute(oMessage, "OrderRestrictions", OrderRestrictions, False)
        Call XMLUtil.SaveAttribute(oMessage, "RFQPrice", RFQPrice, False)
        Call XMLUtil.SaveAttribute(oMessage, "RFQQuantity", RFQQuantity, False)
        Call XMLUtil.SaveAttribute(oMessage, "NonExecutingBroker", NonExecutingBroker, False)
        Call XMLUtil.SaveAttribute(oMessage, "ExecutionDecisionAlgo", ExecutionDecisionAlgo, False)
        Call XMLUtil.SaveAttribute(oMessage, "InvestmentDecisionAlgo", InvestmentDecisionAlgo, False)
        Call XMLUtil.SaveAttribute(oMessage, "DeferralIndicator", DeferralIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "RiskReset", RiskReset, False)
        Call XMLUtil.SaveAttribute(oMessage, "CustomGroupID", CustomGroupID, False)

        Call XMLUtil.SaveAttribute(oMessage, "SettlmntTyp", SettlmntTyp, False)
        Call XMLUtil.SaveAttribute(oMessage, "FutSettDate", FutSettDate, False)
        Call XMLUtil.SaveAttribute(oMessage, "SymbolSfx", SymbolSfx, False)
        Call XMLUtil.SaveAttribute(oMessage, "CountryOfIssue", CountryOfIssue, False)
        Call XMLUtil.SaveAttribute(oMessage, "Issuer", Issuer, False)
        Call XMLUtil.SaveAttribute(oMessage, "LocateReqd", LocateReqd, False)
        Call XMLUtil.SaveAttribute(oMessage, "CashOrderQty", CashOrderQty, False)
        Call XMLUtil.SaveAttribute(oMessage, "Currency", Currency, False)
        Call XMLUtil.SaveAttribute(oMessage, "ComplianceID", ComplianceID, False)
        Call XMLUtil.SaveAttribute(oMessage, "IOIid", IOIid, False)
        Call XMLUtil.SaveAttribute(oMessage, "QuoteID", QuoteID, False)
        Call XMLUtil.SaveAttribute(oMessage, "EffectiveTime", EffectiveTime, False)
        Call XMLUtil.SaveAttribute(oMessage, "Commission", Commission, False)
        Call XMLUtil.SaveAttribute(oMessage, "CommType", CommType, False)
        Call XMLUtil.SaveAttribute(oMessage, "ForexReq", ForexReq, False)
        Call XMLUtil.SaveAttribute(oMessage, "SettlCurrency", SettlCurrency, False)
        Call XMLUtil.SaveAttribute(oMessage, "PegDifference", PegDifference, False)
        Call XMLUtil.SaveAttribute(oMessage, "AccruedInterestAmt", AccruedInterestAmt, False)
        Call XMLUtil.SaveAttribute(oMessage, "CustDirectedOrder", CustDirectedOrder, False)
        Call XMLUtil.SaveAttribute(oMessage, "SORIndicator", SORIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "SettlMethod", SettlMethod, False)
        Call XMLUtil.SaveAttribute(oMessage, "ListID", ListID, False)
        Call XMLUtil.SaveAttribute(oMessage, "Memo", Memo, False)
        Call XMLUtil.SaveAttribute(oMessage, "AvgPXIndicator", AvgPXIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "AvgPxGroupID", AvgPxGroupID, False)
        Call XMLUtil.SaveAttribute(oMessage, "ClearingTradePriceType", ClearingTradePriceType, False)

        Call XMLUtil.SaveAttribute(oMessage, "LastCapacity", LastCapacity, False)
        Call XMLUtil.SaveAttribute(oMessage, "NonExecCIID", NonExecCIID, False)
        Call XMLUtil.SaveAttribute(oMessage, "EMM", EMM, False)
        Call XMLUtil.SaveAttribute(oMessage, "STPAggressorIndicator", STPAggressorIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "DisclosedQtyRandIndicator", DisclosedQtyRandIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "CancelOnDisconnectIndicator", CancelOnDisconnectIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "PegPriceType", PegPriceType, False)
        Call XMLUtil.SaveAttribute(oMessage, "PegOffsetValuee", PegOffsetValuee, False)
        Call XMLUtil.SaveAttribute(oMessage, "DarkExecutionInstruction", DarkExecutionInstruction, False)

        Call XMLUtil.SaveAttribute(oMessage, "UndisclosedPrice", UndisclosedPrice, False)
        Call XMLUtil.SaveAttribute(oMessage, "DisplayQty", DisplayQty, False)
        Call XMLUtil.SaveAttribute(oMessage, "UndisclosedIcebergType", UndisclosedIcebergType, False)
        Call XMLUtil.SaveAttribute(oMessage, "TriggeredStopTimeInForce", TriggeredStopTimeInForce, False)

        Call XMLUtil.SaveAttribute(oMessage, "QuoteReqID", QuoteReqID, False)
        Call XMLUtil.SaveAttribute(oMessage, "RFQAnswerIndicator", RFQAnswerIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "RFQConfirmationIndicator", RFQConfirmationIndicator, False)
        Call XMLUtil.SaveAttribute(oMessage, "ConditionalOrderFlag", ConditionalOrderFlag, False)
        Call XMLUtil.SaveAttribute(oMessage, "FRMARAMPLP", FRMARAMPLP, False)
        Call XMLUtil.SaveAttribute(oMessage, "TradingCollarDollarValue", TradingCollarDollarValue, False)
        Call XMLUtil.SaveAttribute(oMessage, "SelfTradePreventionType", SelfTradePreventionType, False)
        Call XMLUtil.SaveAttribute(oMessage, "CancelOrderOnPause", CancelOrderOnPause, False)
        Call XMLUtil.SaveAttribute(oMessage, "MaxExecutionCost", MaxExecutionCost, False)

        Call XMLUtil.SaveAttribute(oMessage, "Location", Location, False)
        Call XMLUtil.SaveAttribute(oMessage, "SenderID", SenderID, False)

        Call XMLUtil.SaveAttribute(oMessage, "DisplayRange", DisplayRange, False)
        Call XMLUtil.SaveAttribute(oMessage, "ReplenishInst", ReplenishInst, False)

        ' OuterXml of the element returns only the element's own markup, with no XML declaration,
        ' because it is read from the node rather than from the document.
        Return oMessage.OuterXml

    End Function

End Class
