''' <summary>
''' Carries one response's identifiers, error text, a time and thirteen nullable decimal figures,
''' and turns them into bytes, back into fields, or into an XML element. BuildMessageBytes and
''' ParseMessageBytes walk the same fixed field sequence, so each defines the other's layout.
''' InitMessageData supplies the empty state. BuildMessageXML writes the same fields as attributes
''' of a single root element.
''' </summary>
Public Class MsgOrderMarginInquiryResponse
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	''' <summary>
	''' InitMessageData starts these strings as empty text; BinaryWriter.Write throws on a null
	''' String, so setting any of them to Nothing makes BuildMessageBytes fail.
	''' </summary>
	Public UniqueID, AccountID, MarketID, ErrorMessage As String
	Public Time As DateTime
	''' <summary>
	''' Each decimal is nullable, and Nothing stands for "no figure"; InitMessageData resets all of
	''' them to Nothing, and they go through the nullable write and read helpers.
	''' </summary>
	Public AccountCurrentMargin, AccountCurrentPreTradeMargin, AccountCurrentDayMargin, AccountCurrentFullMargin, AccountCurrentAvailableCash As Decimal?
	Public AccountMarginWithOrder, AccountPreTradeMarginWithOrder, AccountDayMarginWithOrder, AccountFullMarginWithOrder As Decimal?
	Public MarginImpact, PreTradeMarginImpact, DayMarginImpact, FullMarginImpact As Decimal?

	''' <summary>
	''' Builds an outgoing message stamped with this class's own version constant.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.OrderMarginInquiryResponse, MessageCategory.Order, mciMessageVersion)
	End Sub

	''' <summary>
	''' Used for received data: the sender's version and this class's version are both handed to the
	''' base together with the raw bytes.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderMarginInquiryResponse, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Resets each field to its empty value: blank strings, Date.MinValue for Time and Nothing for
	''' every decimal.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		UniqueID = ""
		AccountID = ""
		MarketID = ""
		ErrorMessage = ""
		Time = Date.MinValue
		AccountCurrentMargin = Nothing
		AccountCurrentPreTradeMargin = Nothing
		AccountCurrentDayMargin = Nothing
		AccountCurrentFullMargin = Nothing
		AccountCurrentAvailableCash = Nothing
		AccountMarginWithOrder = Nothing
		AccountPreTradeMarginWithOrder = Nothing
		AccountDayMarginWithOrder = Nothing
		AccountFullMarginWithOrder = Nothing
		MarginImpact = Nothing
		PreTradeMarginImpact = Nothing
		DayMarginImpact = Nothing
		FullMarginImpact = Nothing
	End Sub

	''' <summary>
	''' The write order here is the wire format. ParseMessageBytes reads the same fields in the same
	''' sequence, so any field added, removed or moved here must change the same way there.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loStream, System.Text.Encoding.UTF8)

		' BinaryWriter.Write(String) emits a length prefix followed by the UTF-8 bytes, which is
		' what ReadString expects on the other side.
		loWriter.Write(UniqueID)
		loWriter.Write(AccountID)
		loWriter.Write(MarketID)
		loWriter.Write(ErrorMessage)
		Write7BitDatetime(loWriter, Time)

		Write7BitDecimalN(loWriter, AccountCurrentMargin)
		Write7BitDecimalN(loWriter, AccountCurrentPreTradeMargin)
		Write7BitDecimalN(loWriter, AccountCurrentDayMargin)
		Write7BitDecimalN(loWriter, AccountCurrentFullMargin)
		Write7BitDecimalN(loWriter, AccountCurrentAvailableCash)
		Write7BitDecimalN(loWriter, AccountMarginWithOrder)
		Write7BitDecimalN(loWriter, AccountPreTradeMarginWithOrder)
		Write7BitDecimalN(loWriter, AccountDayMarginWithOrder)
		Write7BitDecimalN(loWriter, AccountFullMarginWithOrder)
		Write7BitDecimalN(loWriter, MarginImpact)
		Write7BitDecimalN(loWriter, PreTradeMarginImpact)
		Write7BitDecimalN(loWriter, DayMarginImpact)
		Write7BitDecimalN(loWriter, FullMarginImpact)

		Return loStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim loStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loStream, System.Text.Encoding.UTF8)

		' The two identifiers are upper-cased on read, so a sent UniqueID of "ab12" comes back as
		' "AB12"; MarketID and ErrorMessage are kept as sent.
		UniqueID = UCase(loReader.ReadString())
		AccountID = UCase(loReader.ReadString())
		MarketID = loReader.ReadString()
		ErrorMessage = loReader.ReadString()
		Time = Read7BitDatetime(loReader)

		AccountCurrentMargin = Read7BitDecimalN(loReader)
		AccountCurrentPreTradeMargin = Read7BitDecimalN(loReader)
		AccountCurrentDayMargin = Read7BitDecimalN(loReader)
		AccountCurrentFullMargin = Read7BitDecimalN(loReader)
		AccountCurrentAvailableCash = Read7BitDecimalN(loReader)
		AccountMarginWithOrder = Read7BitDecimalN(loReader)
		AccountPreTradeMarginWithOrder = Read7BitDecimalN(loReader)
		AccountDayMarginWithOrder = Read7BitDecimalN(loReader)
		AccountFullMarginWithOrder = Read7BitDecimalN(loReader)
		MarginImpact = Read7BitDecimalN(loReader)
		PreTradeMarginImpact = Read7BitDecimalN(loReader)
		DayMarginImpact = Read7BitDecimalN(loReader)
		FullMarginImpact = Read7BitDecimalN(loReader)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New Xml.XmlDocument
		Dim loMainNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loMainNode)

		SaveAttribute(loMainNode, "UniqueID", UniqueID)
		SaveAttribute(loMainNode, "AccountID", AccountID)
		SaveAttribute(loMainNode, "MarketID", MarketID)
		SaveAttribute(loMainNode, "ErrorMessage", ErrorMessage)
		SaveAttribute(loMainNode, "Time", Time)
		' Nullable ToString gives an empty string when there is no value, so an unset figure
		' appears as an empty attribute rather than as zero.
		SaveAttribute(loMainNode, "AccountCurrentMargin", AccountCurrentMargin.ToString())
		SaveAttribute(loMainNode, "AccountCurrentPreTradeMargin", AccountCurrentPreTradeMargin.ToString())
		SaveAttribute(loMainNode, "AccountCurrentDayMargin", AccountCurrentDayMargin.ToString())
		SaveAttribute(loMainNode, "AccountCurrentFullMargin", AccountCurrentFullMargin.ToString())
		SaveAttribute(loMainNode, "AccountCurrentAvailableCash", AccountCurrentAvailableCash.ToString())
		SaveAttribute(loMainNode, "AccountMarginWithOrder", AccountMarginWithOrder.ToString())
		SaveAttribute(loMainNode, "AccountPreTradeMarginWithOrder", AccountPreTradeMarginWithOrder.ToString())
		SaveAttribute(loMainNode, "AccountDayMarginWithOrder", AccountDayMarginWithOrder.ToString())
		SaveAttribute(loMainNode, "AccountFullMarginWithOrder", AccountFullMarginWithOrder.ToString())
		SaveAttribute(loMainNode, "MarginImpact", MarginImpact.ToString())
		SaveAttribute(loMainNode, "PreTradeMarginImpact", PreTradeMarginImpact.ToString())
		SaveAttribute(loMainNode, "DayMarginImpact", DayMarginImpact.ToString())
		SaveAttribute(loMainNode, "FullMarginImpact", FullMarginImpact.ToString())

		' Only the root element's markup is returned; the document carries no XML declaration.
		Return loMainNode.OuterXml
	End Function

End Class
