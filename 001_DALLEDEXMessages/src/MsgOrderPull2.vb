''' <summary>
''' Carries an order-pull request: account, exchange and market identifiers, user, session,
''' application and routing identity, a time, a list of orders, extra key/value instructions and a
''' RoutingOrder flag. BuildMessageBytes writes the header, then only the orders whose Send is True
''' in two separate passes around ATSRegulatoryID, then the dictionary and the flag.
''' ParseMessageBytes reads those later parts only when MessageVersion passes thresholds 1 to 4, and
''' uses defaults otherwise. Orders are created only through Add, and the two order passes are
''' matched by list position.
''' </summary>
Public Class MsgOrderPull2
	Inherits Message

	Private Const mciMessageVersion As Short = 5

	Public AccountID, ExchangeID, MarketID As String
	Public ExchangeLoginID As String
	Public ExecutingLoginID As String
	Public ExchangeLocation As String
	Public UserID, UserName, UserAddress, SessionID, AppID, AppName As String
	Public UserRoles As String
	''' <summary>
	''' Only Time.Ticks is sent and rebuilt with New Date, so the value round-trips exactly but its
	''' DateTimeKind comes back as Unspecified.
	''' </summary>
	Public Time As DateTime

	Public UserSvr As String
	Public PrimaryUser As PrimaryUserType
	Public RoutingUserID, RoutingUserName As String
	Public AppType As ApplicationType
	Public ATSRegulatoryID As String

	''' <summary>
	''' Holds every order added, including those with Send set to False; the binary form skips
	''' unsent orders, while the XML form lists them all.
	''' </summary>
	Private moOrders As List(Of Order)
	Public InstructionExtra As Dictionary(Of String, String)
	Public RoutingOrder As Boolean

	Public Sub New()
		MyBase.New(MessageType.OrderPull2, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderPull2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		AccountID = ""
		ExchangeID = ""
		MarketID = ""
		ExchangeLoginID = ""
		ExecutingLoginID = ""
		ExchangeLocation = ""
		UserID = ""
		UserName = ""
		UserAddress = ""
		SessionID = ""
		AppID = ""
		AppName = ""
		UserSvr = ""
		RoutingUserID = ""
		RoutingUserName = ""
		UserRoles = ""
		moOrders = New List(Of Order)
		ATSRegulatoryID = ""
		InstructionExtra = New Dictionary(Of String, String)
	End Sub

	''' <summary>
	''' Creates an order with empty fields and Send set to True, appends it, and returns it for the
	''' caller to fill in.
	''' </summary>
	Public Function Add() As Order
		Dim loOrder As New Order()
		moOrders.Add(loOrder)
		Return loOrder
	End Function

	Default Public ReadOnly Property Item(index As Integer) As Order
		Get
			Return moOrders(index)
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return moOrders.Count
		End Get
	End Property

	Public Function GetEnumerator() As IEnumerator
		Return moOrders.GetEnumerator()
	End Function

	''' <summary>
	''' RemoveAt shifts every later order down one index.
	''' </summary>
	Public Sub Remove(index As Integer)
		moOrders.RemoveAt(index)
	End Sub

	Public Sub Clear()
		moOrders.Clear()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loStream, System.Text.Encoding.UTF8)

		' Counts only orders with Send set to True, because the count written below must equal the
		' number of records that follow; counting every order would make the reader expect records
		' that were never written.
		Dim enSend As Order
		Dim liTotalToSend As Integer = 0
		For Each enSend In moOrders
			If enSend.Send Then liTotalToSend += 1
		Next

		WriteShortString(loWriter, AccountID)
		WriteShortString(loWriter, ExchangeID)
		WriteShortString(loWriter, MarketID)
		WriteShortString(loWriter, ExchangeLoginID)
		WriteShortString(loWriter, UserID)
		WriteShortString(loWriter, UserName)
		WriteShortString(loWriter, UserAddress)
		loWriter.Write(Time.Ticks)
		WriteShortString(loWriter, ExecutingLoginID)

		WriteShortString(loWriter, SessionID)
		WriteShortString(loWriter, AppID)
		WriteShortString(loWriter, AppName)
		WriteShortString(loWriter, UserSvr)
		' The enum is written as an integer in the size IntSize.Byte selects, and
		' ParseMessageBytes must read it back with that same size.
		WriteInt(loWriter, CType(PrimaryUser, Integer), IntSize.Byte)
		WriteShortString(loWriter, RoutingUserID)
		WriteShortString(loWriter, RoutingUserName)
		WriteShortString(loWriter, ExchangeLocation)

		WriteShortString(loWriter, UserRoles)
		WriteInt(loWriter, CType(AppType, Integer), IntSize.Byte)

		loWriter.Write(liTotalToSend)
		For Each loOrder As Order In moOrders
			If loOrder.Send Then
				loOrder.BuildMessageBytes(loWriter)
			End If
		Next
		' ATSRegulatoryID sits between the two order passes; a reader handling version 1 data
		' stops before it.
		WriteShortString(loWriter, ATSRegulatoryID)

		' This second pass uses the same Send filter and order as the first, so the parser's
		' Item(n) matches each tag pair to the order read at the same position.
		For Each loOrder As Order In moOrders
			If loOrder.Send Then
				loOrder.BuildMessageBytes3(loWriter)
			End If
		Next
		WriteStringDictionary(loWriter, InstructionExtra)

		WriteBoolean(loWriter, RoutingOrder)

		Return loStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim loStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loStream, System.Text.Encoding.UTF8)

		moOrders = New List(Of Order)
		' AccountID, UserID, SessionID, AppID and each order's UniqueID are upper-cased on read;
		' the other strings are kept as sent.
		AccountID = UCase(ReadShortString(loReader))
		ExchangeID = ReadShortString(loReader)
		MarketID = ReadShortString(loReader)
		ExchangeLoginID = ReadShortString(loReader)
		UserID = UCase(ReadShortString(loReader))
		UserName = ReadShortString(loReader)
		UserAddress = ReadShortString(loReader)
		Time = New Date(loReader.ReadInt64)
		ExecutingLoginID = ReadShortString(loReader)

		SessionID = UCase(ReadShortString(loReader))
		AppID = UCase(ReadShortString(loReader))
		AppName = ReadShortString(loReader)
		UserSvr = ReadShortString(loReader)
		PrimaryUser = CType(ReadInt(loReader, IntSize.Byte), PrimaryUserType)
		RoutingUserID = ReadShortString(loReader)
		RoutingUserName = ReadShortString(loReader)
		ExchangeLocation = ReadShortString(loReader)

		UserRoles = ReadShortString(loReader)
		AppType = CType(ReadInt(loReader, IntSize.Byte), ApplicationType)

		' Each order is created by Add and fills itself from the reader, so the orders appear in
		' the same order they were sent.
		Dim liCount As Integer = loReader.ReadInt32
		For n As Integer = 0 To liCount - 1
			Call Add().ParseMessageBytes(loReader)
		Next
		' Each later section is read only for versions that carry it. For example, data stamped
		' version 3 yields ATSRegulatoryID and the tag strings, an empty InstructionExtra and
		' RoutingOrder False.
		If MessageVersion > 1 Then
			ATSRegulatoryID = ReadShortString(loReader)
		Else
			ATSRegulatoryID = ""
		End If

		' For versions 1 and 2 the tags keep the decimal text of the Int64 values from the first
		' pass, such as "0" when the sender's tag was not numeric.
		If MessageVersion > 2 Then
			For n As Integer = 0 To liCount - 1
				Item(n).ParseMessageBytes3(loReader)
			Next
		End If

		If MessageVersion > 3 Then
			InstructionExtra = ReadStringDictionary(loReader)
		Else
			InstructionExtra = New Dictionary(Of String, String)
		End If

		If MessageVersion > 4 Then
			RoutingOrder = ReadBoolean(loReader)
		Else
			RoutingOrder = False
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New Xml.XmlDocument
		Dim loMainNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loMainNode)

		SaveAttribute(loMainNode, "RoutingOrder", RoutingOrder)
		SaveAttribute(loMainNode, "AccountID", AccountID)
		SaveAttribute(loMainNode, "ExchangeID", ExchangeID)
		SaveAttribute(loMainNode, "ExchangeLoginID", ExchangeLoginID)
		SaveAttribute(loMainNode, "UserID", UserID)
		SaveAttribute(loMainNode, "UserName", UserName)
		SaveAttribute(loMainNode, "UserAddress", UserAddress)
		SaveAttribute(loMainNode, "MarketID", MarketID)
		SaveAttribute(loMainNode, "Time", Time.ToString)
		SaveAttribute(loMainNode, "ExecutingLoginID", ExecutingLoginID)
		SaveAttribute(loMainNode, "SessionID", SessionID)
		SaveAttribute(loMainNode, "AppID", AppID)
		SaveAttribute(loMainNode, "AppName", AppName)
		SaveAttribute(loMainNode, "UserSvr", UserSvr)
		SaveAttribute(loMainNode, "PrimaryUser", PrimaryUser.ToString)
		SaveAttribute(loMainNode, "RoutingUserID", RoutingUserID)
		SaveAttribute(loMainNode, "RoutingUserName", RoutingUserName)
		SaveAttribute(loMainNode, "ExchangeLocation", ExchangeLocation)
		SaveAttribute(loMainNode, "UserRoles", UserRoles)

		SaveAttribute(loMainNode, "AppType", AppType.ToString)
		SaveAttribute(loMainNode, "ATSRegulatoryID", ATSRegulatoryID)
		' Count reports every order in the list, unsent ones included, so it can be larger than
		' the count carried in the binary form.
		SaveAttribute(loMainNode, "Count", moOrders.Count.ToString())

		Dim loTagNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "InstructionExtra", "")
		loMainNode.AppendChild(loTagNode)
		For Each oExtra As KeyValuePair(Of String, String) In InstructionExtra
			Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Detail", "")
			loTagNode.AppendChild(loNode)
			SaveAttribute(loNode, "Key", oExtra.Key)
			SaveAttribute(loNode, "Value", oExtra.Value)
		Next

		For Each loOrder As Order In moOrders
			loOrder.BuildMessageXML(loMainNode)
		Next


		Return loMainNode.OuterXml
	End Function

	Public Class Order
		Public UniqueID As String
		Public ExchangeOrderID As String
		Public Tag As String
		Public FirstExchangeTag As String
		Public LastExchangeTag As String

		Public TagClOrdId As String

		''' <summary>
		''' True by default; setting it to False keeps the order in the list but leaves it out of
		''' both binary passes.
		''' </summary>
		Public Send As Boolean

		''' <summary>
		''' Friend access means only code in this assembly can construct an order; other callers go
		''' through MsgOrderPull2.Add.
		''' </summary>
		Friend Sub New()
			UniqueID = ""
			ExchangeOrderID = ""
			Tag = ""
			FirstExchangeTag = ""
			LastExchangeTag = ""
			TagClOrdId = ""
			Send = True
		End Sub

		Friend Sub BuildMessageBytes(poWriter As IO.BinaryWriter)
			WriteShortString(poWriter, UniqueID)
			WriteShortString(poWriter, ExchangeOrderID)
			WriteShortString(poWriter, Tag)
			' Long.TryParse leaves 0 in liTag when the text is not a whole number. For example,
			' "12345" is written as 12345, while "" or "A7" is written as 0.
			Dim liTag As Long = 0
			Long.TryParse(FirstExchangeTag, liTag)
			poWriter.Write(liTag)
			liTag = 0
			Long.TryParse(LastExchangeTag, liTag)
			poWriter.Write(liTag)
			WriteShortString(poWriter, TagClOrdId)
		End Sub

		Friend Sub ParseMessageBytes(poReader As IO.BinaryReader)
			UniqueID = UCase(ReadShortString(poReader))
			ExchangeOrderID = ReadShortString(poReader)
			Tag = ReadShortString(poReader)
			' The Int64 values are read back as decimal text, so a tag sent as "007" returns as
			' "7"; ParseMessageBytes3 overwrites both tags when the version is above 2.
			FirstExchangeTag = poReader.ReadInt64.ToString
			LastExchangeTag = poReader.ReadInt64.ToString
			TagClOrdId = ReadShortString(poReader)
		End Sub

		''' <summary>
		''' Writes the tags as full strings, so non-numeric or zero-padded tags survive the round
		''' trip in the versions that read this pass.
		''' </summary>
		Friend Sub BuildMessageBytes3(poWriter As IO.BinaryWriter)
			WriteShortString(poWriter, FirstExchangeTag)
			WriteShortString(poWriter, LastExchangeTag)
		End Sub

		Friend Sub ParseMessageBytes3(poReader As IO.BinaryReader)
			FirstExchangeTag = ReadShortString(poReader)
			LastExchangeTag = ReadShortString(poReader)
		End Sub

		''' <summary>
		''' Appends an Order element under poNode, using poNode's OwnerDocument, so poNode must
		''' already belong to a document.
		''' </summary>
		Public Sub BuildMessageXML(poNode As Xml.XmlNode)
			Dim loNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			poNode.AppendChild(loNode)

			SaveAttribute(loNode, "UniqueID", UniqueID)
			SaveAttribute(loNode, "ExchangeOrderID", ExchangeOrderID)
			SaveAttribute(loNode, "Tag", Tag)
			SaveAttribute(loNode, "Send", Send.ToString)

			SaveAttribute(loNode, "FirstExchangeTag", FirstExchangeTag)
			SaveAttribute(loNode, "LastExchangeTag", LastExchangeTag)
			SaveAttribute(loNode, "TagClOrdId", TagClOrdId)
		End Sub
	End Class
End Class
