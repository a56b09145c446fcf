' Holds one market settlement report as string fields plus three repeating groups (parties,
' collateral changes and fees), and converts it between FIX tag=value bytes, parsed tags and XML.
' InitMessageData resets every field to empty and replaces the groups with new lists.
' BuildMessageBytes writes the base message from MsgFIXBase, then this message's tags, but only
' for the Kalshi message version. ParseTag receives one tag at a time and sends each value either
' to a scalar field or to a group entry. BuildMessageXML writes the same data as attributes and
' child elements.
Imports System.Text

''' <summary>
''' FIX Market Settlement Report Message
''' </summary>
''' <remarks></remarks>
Public Class MsgFIXMarketSettlement
	Inherits MsgFIXBase

	Public MarketSettlementReportID As String                           ' 20105
	Public Symbol As String                                             ' 55
	Public ClearingBusinessDate As String                               ' 715
	Public TotNumMarketSettlementReports As String                      ' 20106
	Public MarketResult As String                                       ' 20107
	Public SettlementPrice As String                                    ' 730
	''' <summary>
	''' Repeating groups; parsing fills each entry field by field, and building writes the entries
	''' in list order.
	''' </summary>
	Public Parties As GroupList(Of FIXParty) 
	Public CollateralChanges As GroupList(Of FIXCollateralChanges) 
	Public Fees As GroupList(Of FIXMiscFees) 

    'Constructors ------------------------------------------------------------------------------------------------------------

	Public Sub New()
		' Message type and category are fixed here; the second constructor also passes a version
		' and raw bytes to the base class, which decodes them.
		MyBase.New(MessageType.FIXMarketSettlement, MessageCategory.Misc)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData As Byte())
		MyBase.New(MessageType.FIXMarketSettlement, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------

    Protected Overrides Sub InitMessageData()
		' Base fields are reset first; LastFragment belongs to the base class but is reset here
		' because this message reads and writes it as tag 893.
		BaseInitMessageData()
		MarketSettlementReportID = ""
		Symbol = ""
		ClearingBusinessDate = ""
		TotNumMarketSettlementReports = ""
		MarketResult = ""
		Me.LastFragment = ""
		SettlementPrice = ""
		' New lists discard any group entries left from earlier content of this instance.
		Parties = new GroupList(Of FIXParty)
		CollateralChanges = new GroupList(Of FIXCollateralChanges)
		Fees = new GroupList(Of FIXMiscFees)
		
	End Sub

	'------------------------------------------------------------------------------------------------------------------------------------------

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oSB As New StringBuilder
		Dim eVersion As FIXUtil.FixMessageVersion

		oSB.Append(BaseBuildMessage())

		eVersion = CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
		
		Select eVersion
			' A version other than Kalshi matches no case, so the output is just the base message.
			Case FIXUtil.FixMessageVersion.Kalshi
				AddTag(oSB, "20105", Me.MarketSettlementReportID)
				AddTag(oSB, "55", Me.Symbol)
				AddTag(oSB, "715", Me.ClearingBusinessDate)
				AddTag(oSB, "20106", Me.TotNumMarketSettlementReports,true)
				AddTag(oSB, "20107", Me.MarketResult)
				AddTag(oSB, "893", Me.LastFragment,true)
				AddTag(oSB, "730", Me.SettlementPrice)
				' Each group's count tag and entries are written only when the list is non-empty;
				' with two parties the output is 20108=2 followed by two runs of 20109, 20110, 704
				' and 705, in list order.
				If Me.Parties.Count > 0 Then
					AddTag(oSB, "20108", Me.Parties.Count)
					For Each o As FIXParty In Me.Parties
						AddTag(oSB, "20109", o.PartyID)
						AddTag(oSB, "20110", o.PartyRole)
						AddTag(oSB, "704", o.LongQty,true)
						AddTag(oSB, "705", o.ShortQty,true)
					Next
				End If
				If Me.CollateralChanges.Count > 0 Then
					AddTag(oSB, "1703", Me.CollateralChanges.Count)
					For Each o As FIXCollateralChanges In Me.CollateralChanges
						AddTag(oSB, "1704", o.CollateralAmountChange)
						AddTag(oSB, "1705", o.CollateralAmountType)
					Next
				End If
				If Me.Fees.Count > 0 Then
					AddTag(oSB, "136", Me.Fees.Count)
					For Each o As FIXMiscFees In Me.Fees
						AddTag(oSB, "137", o.MiscFeeAmt)
						AddTag(oSB, "138", o.MiscFeeCurr,true)
						AddTag(oSB, "139", o.MiscFeeType,true)
						AddTag(oSB, "891", o.MiscFeeBasis,true)
					Next
				End If
		End Select

		Return System.Text.ASCIIEncoding.ASCII.GetBytes(oSB.ToString)

	End Function

	'------------------------------------------------------------------------------------------------------------------------------------------

	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		' A tag the base class accepts is handled there and never reaches the cases below.
		If MyBase.ParseTag(piTag, psValue) Then
			Return True
		End If

		Select piTag
			Case 20105
				Me.MarketSettlementReportID = psValue
			Case 55
				Me.Symbol = psValue
			Case 715
				Me.ClearingBusinessDate = psValue
			Case 20106
				Me.TotNumMarketSettlementReports = psValue
			Case 20107
				Me.MarketResult = psValue
			Case 893
				Me.LastFragment = psValue
			Case 730
				Me.SettlementPrice = psValue
			' Group member tags go to the entry that GetActive returns for that tag; GroupList
			' decides whether that is the current entry or a new one.
			Case 20109
				Me.Parties.GetActive(piTag).PartyID = psValue
			Case 20110
				Me.Parties.GetActive(piTag).PartyRole = psValue
			Case 704
				Me.Parties.GetActive(piTag).LongQty = psValue
			Case 705
				Me.Parties.GetActive(piTag).ShortQty = psValue
			Case 1704
				Me.CollateralChanges.GetActive(piTag).CollateralAmountChange = psValue
			Case 1705
				Me.CollateralChanges.GetActive(piTag).CollateralAmountType = psValue
			Case 137
				Me.Fees.GetActive(piTag).MiscFeeAmt = psValue
			Case 138
				Me.Fees.GetActive(piTag).MiscFeeCurr = psValue
			Case 139
				Me.Fees.GetActive(piTag).MiscFeeType = psValue
			Case 891
				Me.Fees.GetActive(piTag).MiscFeeBasis = psValue
			' Count tags are accepted but not stored, because BuildMessageBytes recomputes each
			' count from the list size.
			Case 136, 1703, 20108		' NoMiscFees, NoCollateralAmountChanges, NoParties
		 ' Do nothing
			Case Else
				' wasn't one of our tags
				Return False
		End Select

		Return True
	End Function

	'------------------------------------------------------------------------------------------------------------------------------------------

    Protected Overrides Function BuildMessageXML() As String
        'Build reply message = Nothing
        Dim oDOM As New Xml.XmlDocument
        ' The root element is named after the message type, and the base attributes are saved
        ' before this message's own.
        Dim oRoot As Xml.XmlNode = oDOM.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDOM.AppendChild(oRoot)
        SaveBaseAttributes(oRoot)

        XMLUtil.SaveAttribute(oRoot, "MarketSettlementReportID", Me.MarketSettlementReportID, False)
        XMLUtil.SaveAttribute(oRoot, "Symbol", Me.Symbol, False)
        XMLUtil.SaveAttribute(oRoot, "ClearingBusinessDate", Me.ClearingBusinessDate, False)
        XMLUtil.SaveAttribute(oRoot, "TotNumMarketSettlementReports", Me.TotNumMarketSettlementReports, False)
        XMLUtil.SaveAttribute(oRoot, "MarketResult", Me.MarketResult, False)
        XMLUtil.SaveAttribute(oRoot, "LastFragment", Me.LastFragment, False)
        XMLUtil.SaveAttribute(oRoot, "SettlementPrice", Me.SettlementPrice, False)
        ' Each group entry appends its own XML under the root: parties first, then collateral
        ' changes, then fees.
        For Each o As FIXParty In Me.Parties
            o.AddMessageXML(oRoot)
        Next
        For Each o As FIXCollateralChanges In Me.CollateralChanges
            o.AddMessageXML(oRoot)
        Next
        For Each o As FIXMiscFees In Me.Fees
            o.AddMessageXML(oRoot)
        Next


        Return oRoot.OuterXml
    End Function

End Class
