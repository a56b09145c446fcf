Imports Microsoft.VisualBasic.CompilerServices
Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Api

''' <summary>
''' Request to create a user-defined spread. It holds order-routing identity fields and an embedded
''' MsgMarketDetails message.
''' </summary>
Public Class MsgCreateUDS
  Inherits Message

  ''' <summary>
  ''' Current wire version, passed to the base class by both constructors; ParseMessageBytes has one
  ''' block per version up to 6, so raising this means adding a matching write at the end of
  ''' BuildMessageBytes and a new version block in the parser.
  ''' </summary>
  Private Const mciMessageVersion As Short = 6

  ''' <summary>
  ''' Always uppercase after InitMessageData or ParseMessageBytes; a value assigned directly is sent
  ''' as given.
  ''' </summary>
  Public RequestID As String
  Public AccountID As String
  Public UserID As String
  Public ExecutingGroupID As String
  Public ExecutingLoginID As String
  Public ExchangeLoginID As String
  Public ExchangeLocation As String
  Public SMPID As String
  Public CustomerReference As String
  Public AvgPriceIndicator As AvgPriceIndicatorType
  Public AvgPriceGroupID As String
  Public AccountCode As AccountCode
  Public ClearingTradePriceType As ClearingTradePriceType
  Public CustOrderHandlingInst As CustOrderHandlingInstType
  Public CTI As CTI
  Public Origin As Origin
  Public AccountNumber As String
  Public PrimaryUser As PrimaryUserType
  Public AppType As ApplicationType
  Public SessionID As String
  ''' <summary>
  ''' Serialized as a framed nested message between ExecutingLoginID and ExchangeLoginID, not as a
  ''' plain field.
  ''' </summary>
  Public Details As MsgMarketDetails
  ''' <summary>
  ''' Stays False when a payload older than version 6 is parsed.
  ''' </summary>
  Public RoutingOrder As Boolean

  ''' <summary>
  ''' Builds an outgoing request at the current version, mciMessageVersion.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.CreateUDS, MessageCategory.Order, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' piMessageVersion gives the layout of pbData, which ParseMessageBytes checks through
  ''' MessageVersion; a version 2 payload, for example, leaves SMPID onward at their defaults.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.CreateUDS, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ' Each new request gets a fresh uppercase GUID. The parser also uppercases RequestID, so both
    ' sides compare in one form.
    Me.RequestID = Guid.NewGuid.ToString.ToUpper
    ' PrimaryUser, AppType and RoutingOrder are not set in this method, so they keep their type
    ' defaults of zero and False.
    Me.AccountID = ""
    Me.UserID = ""
    Me.ExecutingGroupID = ""
    Me.ExecutingLoginID = ""
    Me.ExchangeLoginID = ""
    Me.ExchangeLocation = ""
    Me.SessionID = ""
    Me.SMPID = ""
    Me.CustomerReference = ""
    Me.AvgPriceIndicator = Api.AvgPriceIndicatorType.None
    Me.AvgPriceGroupID = ""
    Me.AccountCode = Api.AccountCode.NotDefined
    Me.ClearingTradePriceType = Api.ClearingTradePriceType.NotDefined
    Me.CustOrderHandlingInst = Api.CustOrderHandlingInstType.None
    ' A fresh Details object lets BuildMessageBytes read Details.Bytes even if the caller never
    ' sets market details.
    Me.Details = New MsgMarketDetails
    Me.AccountNumber = String.Empty
    Me.CTI = Api.CTI.NotSet
    Me.Origin = Api.Origin.None
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moStream As New MemoryStream
    Dim moWriter As New BinaryWriter(moStream, Encoding.UTF8)

    WriteShortString(moWriter, Me.RequestID)
    WriteShortString(moWriter, Me.AccountID)
    WriteShortString(moWriter, Me.UserID)
    WriteShortString(moWriter, Me.ExecutingGroupID)
    WriteShortString(moWriter, Me.ExecutingLoginID)

    ' The embedded details are framed as type (Int16), version (Int16), byte length (Int32), then
    ' the raw bytes, and the parser reads these four in the same order. This block must stay
    ' before ExchangeLoginID, because version 1 payloads end right after it.
    moWriter.Write(CType(Me.Details.MessageType, Short))
    moWriter.Write(CType(Me.Details.MessageVersion, Short))
    ' The parser reads exactly this many bytes, so the count must match the array written on the
    ' next line.
    moWriter.Write(CType(Me.Details.Bytes.Length, Integer))
    moWriter.Write(Me.Details.Bytes)

    WriteShortString(moWriter, Me.ExchangeLoginID)
    WriteShortString(moWriter, Me.ExchangeLocation)
    ' PrimaryUser, AppType and AccountCode are each written as a single byte.
    WriteInt(moWriter, Convert.ToInt32(Me.PrimaryUser), IntSize.Byte)
    ' AppType is passed without Convert.ToInt32, unlike PrimaryUser, but it is written at the same
    ' single-byte size.
    WriteInt(moWriter, Me.AppType, IntSize.Byte)
    WriteShortString(moWriter, Me.SessionID)
    WriteShortString(moWriter, Me.SMPID)
    WriteShortString(moWriter, Me.CustomerReference)
    ' Everything from here must follow the parser's version blocks in order: SMPID through
    ' CustOrderHandlingInst (version 3), AccountNumber (4), CTI and Origin (5), RoutingOrder (6).
    Write7BitInt(moWriter, Me.AvgPriceIndicator)
    WriteShortString(moWriter, Me.AvgPriceGroupID)
    WriteInt(moWriter, Convert.ToInt32(Me.AccountCode), IntSize.Byte)
    Write7BitInt(moWriter, Me.ClearingTradePriceType)
    Write7BitInt(moWriter, Me.CustOrderHandlingInst)
    WriteShortString(moWriter, Me.AccountNumber)
    Write7BitInt(moWriter, Me.CTI)
    Write7BitInt(moWriter, Me.Origin)
    ' RoutingOrder is the last field and is read only when MessageVersion is above 5.
    WriteBoolean(moWriter, Me.RoutingOrder)

    ' ToArray copies the whole buffer whatever the stream position is, so the writer does not need
    ' to be flushed or rewound.
    Return moStream.ToArray()

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moStream As New MemoryStream(pbData)
    Dim moReader As New BinaryReader(moStream, Encoding.UTF8)

    ' The uppercasing matches InitMessageData, so IDs created locally and IDs received compare in
    ' the same form.
    Me.RequestID = ReadShortString(moReader).ToUpper
    Me.AccountID = ReadShortString(moReader)
    Me.UserID = ReadShortString(moReader)
    Me.ExecutingGroupID = ReadShortString(moReader)
    Me.ExecutingLoginID = ReadShortString(moReader)

    Dim lnType As Short
    Dim lnVersion As Short
    Dim lnByteLength As Integer
    Dim lnBytes As Byte()

    lnType = moReader.ReadInt16
    lnVersion = moReader.ReadInt16
    lnByteLength = moReader.ReadInt32
    ' BinaryReader.ReadBytes returns a shorter array, without an error, if the stream ends before
    ' lnByteLength bytes.
    lnBytes = moReader.ReadBytes(lnByteLength)

    ' DirectCast throws InvalidCastException if the embedded type is not a MsgMarketDetails.
    Me.Details = DirectCast(Message.GetMessageFromMessageType(lnType, lnVersion, lnBytes), MsgMarketDetails)

    ' A version 1 payload ends after the details. This block has no Else, so these five fields
    ' keep whatever values they held before parsing.
    If (Me.MessageVersion > 1) Then
      Me.ExchangeLoginID = ReadShortString(moReader)
      Me.ExchangeLocation = ReadShortString(moReader)
      Me.PrimaryUser = CType(ReadInt(moReader, IntSize.Byte), PrimaryUserType)
      Me.AppType = CType(ReadInt(moReader, IntSize.Byte), ApplicationType)

      ' SessionID is uppercased on read only; the writer sends it as set.
      Me.SessionID = UCase(ReadShortString(moReader))
    End If

    ' For payloads older than version 3, the Else branch sets the same defaults as
    ' InitMessageData, so older and newer senders give the same values.
    If (Me.MessageVersion > 2) Then
      Me.SMPID = ReadShortString(moReader)
      Me.CustomerReference = ReadShortString(moReader)
      Me.AvgPriceIndicator = CType(Read7BitInt(moReader), AvgPriceIndicatorType)
      Me.AvgPriceGroupID = ReadShortString(moReader)
      Me.AccountCode = CType(ReadInt(moReader, IntSize.Byte), AccountCode)
      Me.ClearingTradePriceType = CType(Read7BitInt(moReader), ClearingTradePriceType)
      Me.CustOrderHandlingInst = CType(Read7BitInt(moReader), CustOrderHandlingInstType)
    Else
      Me.SMPID = ""
      Me.CustomerReference = ""
      Me.AvgPriceIndicator = Api.AvgPriceIndicatorType.None
      Me.AvgPriceGroupID = ""
      Me.AccountCode = Api.AccountCode.NotDefined
      Me.ClearingTradePriceType = Api.ClearingTradePriceType.NotDefined
      Me.CustOrderHandlingInst = Api.CustOrderHandlingInstType.None
    End If

    ' Trace for a version 4 payload: AccountNumber is read here, then CTI becomes NotSet, Origin
    ' becomes None and RoutingOrder becomes False in the blocks below.
    If (Me.MessageVersion > 3) Then
      Me.AccountNumber = ReadShortString(moReader)
    Else
      Me.AccountNumber = String.Empty
    End If

    If (Me.MessageVersion > 4) Then
      Me.CTI = CType(Read7BitInt(moReader), CTI)
      Me.Origin = CType(Read7BitInt(moReader), Origin)
    Else
      Me.CTI = CTI.NotSet
      Me.Origin = Api.Origin.None
    End If

    If (Me.MessageVersion > 5) Then
      Me.RoutingOrder = ReadBoolean(moReader)
    Else
      Me.RoutingOrder = False
    End If

  End Sub

  ''' <summary>
  ''' Builds a single element named after MessageType, with each field as an attribute and the
  ''' details XML as its children.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As XmlDocument
    Dim node As XmlNode

    xml = New XmlDocument
    node = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

    xml.AppendChild(node)

    ' Attribute order does not follow the binary layout; only the attribute names matter to
    ' readers of this XML.
    XMLUtil.SaveAttribute(node, "RoutingOrder", Me.RoutingOrder)
    XMLUtil.SaveAttribute(node, "RequestID", Me.RequestID)
    XMLUtil.SaveAttribute(node, "AccountID", Me.AccountID)
    XMLUtil.SaveAttribute(node, "UserID", Me.UserID)
    XMLUtil.SaveAttribute(node, "ExecutingGroupID", Me.ExecutingGroupID)
    XMLUtil.SaveAttribute(node, "ExecutingLoginID", Me.ExecutingLoginID)
    XMLUtil.SaveAttribute(node, "ExchangeLocation", Me.ExchangeLocation)
    XMLUtil.SaveAttribute(node, "ExchangeLoginID", Me.ExchangeLoginID)
    ' PrimaryUser, AppType and AccountCode are saved by name through ToString. AvgPriceIndicator,
    ' ClearingTradePriceType, CustOrderHandlingInst, CTI and Origin are passed as enum values, so
    ' their text depends on the SaveAttribute overload chosen.
    XMLUtil.SaveAttribute(node, "PrimaryUser", Me.PrimaryUser.ToString)
    XMLUtil.SaveAttribute(node, "AppType", Me.AppType.ToString)
    XMLUtil.SaveAttribute(node, "SessionID", Me.SessionID)
    XMLUtil.SaveAttribute(node, "SMPID", Me.SMPID)
    XMLUtil.SaveAttribute(node, "CustomerReference", Me.CustomerReference)
    XMLUtil.SaveAttribute(node, "AvgPriceIndicator", Me.AvgPriceIndicator)
    XMLUtil.SaveAttribute(node, "AvgPriceGroupID", Me.AvgPriceGroupID)
    XMLUtil.SaveAttribute(node, "AccountCode", Me.AccountCode.ToString)
    XMLUtil.SaveAttribute(node, "ClearingTradePriceType", Me.ClearingTradePriceType)
    XMLUtil.SaveAttribute(node, "CustOrderHandlingInst", Me.CustOrderHandlingInst)
    XMLUtil.SaveAttribute(node, "AccountNumber", Me.AccountNumber)
    XMLUtil.SaveAttribute(node, "CTI", Me.CTI)
    XMLUtil.SaveAttribute(node, "Origin", Me.Origin)
    ' Sets the element's children to the details XML; the attributes above are kept. ToXML has to
    ' return a well-formed fragment, or this assignment throws.
    node.InnerXml = Me.Details.ToXML

    ' OuterXml returns the element itself, so the result holds both the attributes and the nested
    ' details.
    Return node.OuterXml
  End Function

End Class
