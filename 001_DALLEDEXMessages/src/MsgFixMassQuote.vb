' Represents a mass quote order message: top-level quote attributes, quote sets that each hold
' quote entries, and lists of order attributes, parties and nested parties, all kept as strings.
' InitMessageData clears everything. BuildMessageBytes appends the base message, then a tag layout
' chosen by message version (ICE or Euronext Optiq), each with its own tags and order. ParseTag
' takes one tag at a time and fills either a top-level field or, through GetActive, the current
' entry of a group, including entries nested inside the current quote set. BuildMessageXML writes
' the top-level attributes and the quote sets as XML.
Imports System.Text

Public Class MsgFixMassQuote
	Inherits MsgFIXBase

	' QUOTE set top-level attributes
	Public QuoteID As String                            ' 117
	''' <summary>
	''' These fields have no tag comment; in BuildMessageBytes and ParseTag they map, in declaration
	''' order, to 9050, 9821, 9822, 9139 and 9700 through 9707, and only the ICE layout writes them.
	''' </summary>
	Public RiskProtectionReset As String
	Public SelfMatchPreventionID As String
	Public SelfMatchPreventionInstruction As String
	Public OriginatorUserID As String
	Public DirectElectronicAccess As String
	Public TradingCapacity As String
	Public LiquidityProvision As String
	Public CommodityDerivIndicator As String
	Public InvestmentDecision As String
	Public ExecutionDecision As String
	Public ClientIDCode As String
	Public MiFIDID As String
	Public LastCapacity As String                       ' 29
    Public AccountCode As String                        ' 6399
    Public LPRole As String                             ' 20021
	Public OrderOrigination As String                   ' 1724
	Public RFEAnswer As String                          ' 20022
	Public ClearingInstruction As String                ' 577
	Public Text As String                               ' 58
	''' <summary>
	''' These four use tags 1, 9941, 7443 and 1028; the first three are written only in the Optiq
	''' layout, and ManualOrderIndicator only in ICE.
	''' </summary>
	Public Account As String
	Public TechnicalOrdType As String
	Public PostingAction As String
	Public ManualOrderIndicator As String

	''' <summary>
	''' Each QuoteSet holds a group list of its own. Parties and NestedParties share the FIXParty
	''' type but are filled from different tag numbers, which keeps them apart during parsing.
	''' </summary>
	Public QuoteSets As GroupList(Of QuoteSet)
	Public OrderAttributes As GroupList(Of FIXOrderAttribute)
	Public Parties As GroupList(Of FIXParty)
    Public NestedParties As GroupList(Of FIXParty)

	'------------------------------------------------------------------------------------------------------------------------------------------

	Public Sub New()
		' Type and category are fixed; the second constructor passes a version and raw bytes to
		' the base class for decoding.
		MyBase.New(MessageType.FixMassQuote, MessageCategory.Order)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.FixMassQuote, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	'------------------------------------------------------------------------------------------------------------------------------------------

	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		QuoteID = ""
		RiskProtectionReset = ""
		SelfMatchPreventionID = ""
		SelfMatchPreventionInstruction = ""
		OriginatorUserID = ""
		DirectElectronicAccess = ""
		TradingCapacity = ""
		LiquidityProvision = ""
		CommodityDerivIndicator = ""
		InvestmentDecision = ""
		ExecutionDecision = ""
		ClientIDCode = ""
		MiFIDID = ""
		LastCapacity = ""
		Me.AccountCode = ""
        LPRole = ""
		OrderOrigination = ""
		RFEAnswer = ""
		ClearingInstruction = ""
		Text = ""
		Account = ""
		TechnicalOrdType = ""
		PostingAction = ""
		ManualOrderIndicator = ""
		
		' New lists discard group entries left from any earlier content of this instance.
		QuoteSets = New GroupList(Of QuoteSet)
		OrderAttributes = New GroupList(Of FIXOrderAttribute)
		Parties = New GroupList(Of FIXParty)
		NestedParties = New GroupList(Of FIXParty)

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oSB As New StringBuilder
		
		Dim eVersion As FIXUtil.FixMessageVersion
      
        oSB.Append(BaseBuildMessage())

		' The numeric MessageVersion selects the tag layout; a version that matches neither case
		' yields only the base message.
		eVersion = CType(Me.MessageVersion, FIXUtil.FixMessageVersion)

		Select eVersion

			' ICE layout: top-level quote fields, then quote sets whose entries are identified by
			' Symbol and carry TransactTime.
			Case FIXUtil.FixMessageVersion.ICE
				'-- Quote --

				AddTag(oSB, "117", Me.QuoteID)							' Quote ID
				AddTag(oSB, "9050", Me.RiskProtectionReset,true)
				AddTag(oSB, "9821", Me.SelfMatchPreventionID,true)
				AddTag(oSB, "9822", Me.SelfMatchPreventionInstruction,true)
				AddTag(oSB, "9139", Me.OriginatorUserID)
				AddTag(oSB, "9700", Me.DirectElectronicAccess,true)
				AddTag(oSB, "9701", Me.TradingCapacity,true)
				AddTag(oSB, "9702", Me.LiquidityProvision,true)
				AddTag(oSB, "9703", Me.CommodityDerivIndicator,true)
				AddTag(oSB, "9704", Me.InvestmentDecision,true)
				AddTag(oSB, "9705", Me.ExecutionDecision,true)
				AddTag(oSB, "9706", Me.ClientIDCode,true)
				AddTag(oSB, "9707", Me.MiFIDID,true)
				AddTag(oSB, "1028", Me.ManualOrderIndicator,true)
				
				' Add Quote Entry group 
				AddTag(oSB, "296", Me.QuoteSets.Count)						' No quote sets
				' The quote set count is written even when it is zero. With two sets of three
				' entries each, the output is 296=2, then for each set 302, 311, 304 and 295=3,
				' followed by three runs of 299 through 60. Tag 295 is the actual list size, while
				' 304 is whatever text was stored.
				For Each oQS As QuoteSet In Me.QuoteSets
				
					AddTag(oSB, "302", oQS.QuoteSetID)									' Quote set ID
					AddTag(oSB, "311", oQS.UnderlyingSymbol)						' Underlying symbol
					AddTag(oSB, "304", oQS.TotQuoteEntries)						' Total number of quote entries
					AddTag(oSB, "295", oQS.QuoteEntries.Count)						' Number of quote entries
				
					For Each oQE As QuoteEntry In oQS.QuoteEntries
						AddTag(oSB, "299", oQE.QuoteEntryID)					' Quote entry ID
						AddTag(oSB, "55", oQE.Symbol)						    ' Symbol
						AddTag(oSB, "132", oQE.BidPx)							' Bid Price
						AddTag(oSB, "133", oQE.OfferPx)							' Offer Price
						AddTag(oSB, "134", oQE.BidSize)							' Bid Size
						AddTag(oSB, "135", oQE.OfferSize)						' Offer Size
						AddTag(oSB, "60", oQE.TransactTime)						' Transact Time
					Next					
				Next
                ' Optiq layout: entries are identified by SecurityID and SecurityIDSource instead
                ' of Symbol and carry tag 20020. Each size comes before its price, TransactTime is
                ' omitted, and the set omits UnderlyingSymbol.
                Case FIXUtil.FixMessageVersion.EuronextOptiq

                    AddTag(oSB, "117", Me.QuoteID)							' Quote id
                    AddTag(oSB, "29", Me.LastCapacity)    
                    AddTag(oSB, "6399", Me.AccountCode)                     ' established to determine comission and account code for omnibus orders
                    AddTag(oSB, "20021", Me.LPRole)                         ' LP Role established to differentiate trades
                    AddTag(oSB, "1724", Me.OrderOrigination,True)
                    ' Order attributes and nested parties write their count and entries only when
                    ' non-empty, whereas the party count 453 is always written, as 453=0 for an
                    ' empty list.
                    If Me.OrderAttributes.Count > 0 Then
                        AddTag(oSB, "2593", Me.OrderAttributes.Count)
                        For Each oOAttr As FIXOrderAttribute In Me.OrderAttributes
                            AddTag(oSB, "2594", oOAttr.OrderAttributeType)
                            AddTag(oSB, "2595", oOAttr.OrderAttributeValue)
                        Next
                    End If
                    AddTag(oSB, "20022", Me.RFEAnswer)                      ' RFE Answer.  0 means ignore, 1 means consider
                    AddTag(oSB, "577", Me.ClearingInstruction, True)
                    AddTag(oSB, "58", Me.Text, True)
                    AddTag(oSB, "453", Me.Parties.Count)
                    For Each oP As FIXParty In Me.Parties
                        AddTag(oSB, "448", oP.PartyID)
                        AddTag(oSB, "447", oP.PartyIDSource)
                        AddTag(oSB, "452", oP.PartyRole)
                        AddTag(oSB, "2376", oP.PartyRoleQualifier)
                    Next
                    If Me.NestedParties.Count > 0 Then
                        AddTag(oSB, "539", Me.NestedParties.Count)
                        For Each oP As FIXParty In Me.NestedParties
                            AddTag(oSB, "524", oP.PartyID)
                            AddTag(oSB, "525", oP.PartyIDSource)
                            AddTag(oSB, "538", oP.PartyRole)
                            AddTag(oSB, "2384", oP.PartyRoleQualifier)
                        Next
                    End If
                    AddTag(oSB, "1", Me.Account, True)
                    AddTag(oSB, "9941", Me.TechnicalOrdType, True)
                    AddTag(oSB, "7443", Me.PostingAction, True)

                    ' Add Quote Entry group 
                    AddTag(oSB, "296", Me.QuoteSets.Count)						' No quote sets
                    For Each oQS As QuoteSet In Me.QuoteSets

                        AddTag(oSB, "302", oQS.QuoteSetID)									' Quote set ID
                        AddTag(oSB, "304", oQS.TotQuoteEntries)						' Total number of quote entries
                        AddTag(oSB, "295", oQS.QuoteEntries.Count)						' Number of quote entries

                        For Each oQE As QuoteEntry In oQS.QuoteEntries
                            AddTag(oSB, "299", oQE.QuoteEntryID)					' Quote entry ID
                            AddTag(oSB, "48", oQE.SecurityID)						    ' Security ID
                            AddTag(oSB, "22", oQE.SecurityIDSource)						' Security ID source
                            AddTag(oSB, "20020", oQE.EMM)							' all markets
                            AddTag(oSB, "134", oQE.BidSize)							' Bid Size
                            AddTag(oSB, "132", oQE.BidPx)							' Bid Price
                            AddTag(oSB, "135", oQE.OfferSize)						' Offer Size
                            AddTag(oSB, "133", oQE.OfferPx)							' Offer Price
                        Next
                    Next
		End Select

		Return System.Text.ASCIIEncoding.ASCII.GetBytes(oSB.ToString)

	End Function

	'------------------------------------------------------------------------------------------------------------------------------------------

    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        ' A tag the base class accepts is handled there, so the cases below see only tags the base
        ' leaves.
        If MyBase.ParseTag(piTag, psValue) Then Return True

        Select piTag
            Case 117
                QuoteID = psValue

            ' Quote set tags update the set that GetActive returns. Entry tags first resolve the
            ' active set and then the active entry inside it, so an entry's values land in
            ' whichever set is current when they arrive.
            Case 302
                Me.QuoteSets.GetActive(piTag).QuoteSetID = psValue

            Case 311
                Me.QuoteSets.GetActive(piTag).UnderlyingSymbol = psValue

            Case 304
                Me.QuoteSets.GetActive(piTag).TotQuoteEntries = psValue

            Case 295
                ' The entry count value is not stored; the call only resolves the active quote set
                ' for this tag, and building recomputes the count from the list size.
                Me.QuoteSets.GetActive(piTag)

            Case 299
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).QuoteEntryID = psValue

            Case 55
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).Symbol = psValue

            Case 48
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityID = psValue

            Case 22
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityIDSource = psValue

            Case 132
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).BidPx = psValue

            Case 133
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).OfferPx = psValue

            Case 134
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).BidSize = psValue

            Case 135
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).OfferSize = psValue

            Case 60
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).TransactTime = psValue

            Case 20020
                Me.QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).EMM = psValue
            Case 9050
                RiskProtectionReset = psValue
            Case 9139
                OriginatorUserID = psValue
            Case 9700
                DirectElectronicAccess = psValue
            Case 9701
                TradingCapacity = psValue
            Case 9702
                LiquidityProvision = psValue
            Case 9703
                CommodityDerivIndicator = psValue
            Case 9704
                InvestmentDecision = psValue
            Case 9705
                ExecutionDecision = psValue
            Case 9706
                ClientIDCode = psValue
            Case 9707
                MiFIDID = psValue
            Case 9821
                SelfMatchPreventionID = psValue
            Case 9822
                SelfMatchPreventionInstruction = psValue
            Case 29
                LastCapacity = psValue
            Case 6399
                Me.AccountCode = psValue
            Case 20021
                LPRole = psValue
            Case 1724
                OrderOrigination = psValue
            Case 20022
                RFEAnswer = psValue
            Case 577
                ClearingInstruction = psValue
            Case 58
                Text = psValue
            Case 1
                Account = psValue
            Case 9941
                TechnicalOrdType = psValue
            Case 7443
                PostingAction = psValue
            Case 2594
                OrderAttributes.GetActive(piTag).OrderAttributeType = psValue
            Case 2595
                OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue
            ' Party and nested party tags use distinct numbers, so each value lands in the right
            ' list even though both lists hold FIXParty entries.
            Case 448
                Parties.GetActive(piTag).PartyID = psValue
            Case 447
                Parties.GetActive(piTag).PartyIDSource = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 2376
                Parties.GetActive(piTag).PartyRoleQualifier = psValue
            Case 524
                NestedParties.GetActive(piTag).PartyID = psValue
            Case 525
                NestedParties.GetActive(piTag).PartyIDSource = psValue
            Case 538
                NestedParties.GetActive(piTag).PartyRole = psValue
            Case 2384
                NestedParties.GetActive(piTag).PartyRoleQualifier = psValue
            Case 1028
                ManualOrderIndicator = psValue

            ' Group count tags are accepted without action, because group sizes come from the
            ' entries created by member tags.
            Case 296, 453, 539, 2593    ' NoQuoteSets, NoPartyIDs, NoNestedPartyIDs, NoOrderAttributes
            Case Else
				' wasn't one of our tags
				Return False

		End Select

		Return True
	End Function


	Protected Overrides Function BuildMessageXML() As String
		'Build reply message = Nothing
		Dim oDOM As New Xml.XmlDocument
		' The root element is named after the message type, and the base attributes are saved
		' before this message's own.
		Dim oRoot As Xml.XmlNode = oDOM.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		oDOM.AppendChild(oRoot)
		SaveBaseAttributes(oRoot)

		' Only the attributes listed here go to XML; the Optiq-only fields, parties, nested
		' parties and order attributes are not written by this method.
		XMLUtil.SaveAttribute(oRoot, "QuoteID", Me.QuoteID,False)
		XMLUtil.SaveAttribute(oRoot, "RiskProtectionReset", Me.RiskProtectionReset,False)
        XMLUtil.SaveAttribute(oRoot, "SelfMatchPreventionID", Me.SelfMatchPreventionID, False)
        XMLUtil.SaveAttribute(oRoot, "SelfMatchPreventionInstruction", Me.SelfMatchPreventionInstruction, False)
        XMLUtil.SaveAttribute(oRoot, "OriginatorUserID", Me.OriginatorUserID, False)
        XMLUtil.SaveAttribute(oRoot, "DirectElectronicAccess", Me.DirectElectronicAccess, False)
        XMLUtil.SaveAttribute(oRoot, "TradingCapacity", Me.TradingCapacity, False)
        XMLUtil.SaveAttribute(oRoot, "LiquidityProvision", Me.LiquidityProvision, False)
        XMLUtil.SaveAttribute(oRoot, "CommodityDerivIndicator", Me.CommodityDerivIndicator, False)
        XMLUtil.SaveAttribute(oRoot, "InvestmentDecision", Me.InvestmentDecision, False)
        XMLUtil.SaveAttribute(oRoot, "ExecutionDecision", Me.ExecutionDecision, False)
        XMLUtil.SaveAttribute(oRoot, "ClientIDCode", Me.ClientIDCode, False)
        XMLUtil.SaveAttribute(oRoot, "MiFIDID", Me.MiFIDID, False)
        XMLUtil.SaveAttribute(oRoot, "ManualOrderIndicator", Me.ManualOrderIndicator, False)


        ' Each quote set becomes an element named Alloc under the root, with one QuoteEntry child
        ' per entry, in list order.
        For Each oQuote As QuoteSet In Me.QuoteSets
            Dim oAllocation As Xml.XmlNode = oDOM.CreateNode(Xml.XmlNodeType.Element, "Alloc", "")
            oRoot.AppendChild(oAllocation)
            '-- QuoteSets --
            XMLUtil.SaveAttribute(oAllocation, "QuoteSetID", oQuote.QuoteSetID)
            XMLUtil.SaveAttribute(oAllocation, "UnderlyingSymbol", oQuote.UnderlyingSymbol)
            XMLUtil.SaveAttribute(oAllocation, "TotQuoteEntries", oQuote.TotQuoteEntries)

            '-- Quote Entries --
            For Each oQEntry As QuoteEntry In oQuote.QuoteEntries
                Dim oQE As Xml.XmlNode = oDOM.CreateNode(Xml.XmlNodeType.Element, "QuoteEntry", "")
                oAllocation.AppendChild(oQE)
                ' The entry attributes cover the ICE fields; SecurityID, SecurityIDSource and EMM
                ' are not included.
                XMLUtil.SaveAttribute(oQE, "QuoteEntryID", oQEntry.QuoteEntryID)
                XMLUtil.SaveAttribute(oQE, "Symbol", oQEntry.Symbol)
                XMLUtil.SaveAttribute(oQE, "BidPx", oQEntry.BidPx)
                XMLUtil.SaveAttribute(oQE, "OfferPx", oQEntry.OfferPx)
                XMLUtil.SaveAttribute(oQE, "BidSize", oQEntry.BidSize)
                XMLUtil.SaveAttribute(oQE, "OfferSize", oQEntry.OfferSize)
                XMLUtil.SaveAttribute(oQE, "TransactTime", oQEntry.TransactTime)
            Next
        Next

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' One quote set; its entries form a group list of their own, created in the constructor so
    ''' parsing can add entries right away.
    ''' </summary>
    Public Class QuoteSet
        Public QuoteSetID As String                         ' 302
        Public UnderlyingSymbol As String                   ' 311
        Public TotQuoteEntries As String                    ' 304
        Public QuoteEntries As GroupList(Of QuoteEntry)

        ' 295
        Public Sub New()
            QuoteEntries = New GroupList(Of QuoteEntry)
        End Sub

    End Class

    ''' <summary>
    ''' One quote entry; the fields without a tag comment map to 299 (QuoteEntryID), 48
    ''' (SecurityID), 22 (SecurityIDSource) and 20020 (EMM).
    ''' </summary>
    Public Class QuoteEntry
        Public QuoteEntryID As String
        Public Symbol As String                             ' 55
        Public SecurityID As String
        Public SecurityIDSource As String
        Public BidPx As String                              ' 132
        Public OfferPx As String                            ' 133
        Public BidSize As String                            ' 134
        Public OfferSize As String                          ' 135
        Public TransactTime As String                       ' 60
        Public EMM As String

        Public Sub New()
        End Sub
    End Class
End Class
