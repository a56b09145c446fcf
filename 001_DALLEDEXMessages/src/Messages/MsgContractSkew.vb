Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Volatility skews of the expiries of an option contract.
''' </summary>
Public Class MsgContractSkew
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public Delayed As Boolean
  Public Mode As MarketMode
  ''' <summary>
  ''' InitMessageData and ReadFields always replace this with a new list. WriteFields reads its
  ''' Count.
  ''' </summary>
  Public Expiries As List(Of MsgContractSkew.Expiry)

  Public Sub New()
    MyBase.New(MessageType.ContractSkew, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractSkew, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One expiry's skew. BaseKnots starts as an empty dictionary, so Write works on a new instance
  ''' without further setup.
  ''' </summary>
  Public Class Expiry
    Public ExpiryDate As Integer = 0
    Public ExpiryType As Integer = 0
    Public TradeDate As Date = Date.MinValue
    Public Time As Date = Date.MinValue
    Public TimeInYears As Double = 0.0R
    Public UnderlyingCash As Double = 0.0R
    Public BaseKnots As MsgContractSkew.KnotDictionary = New MsgContractSkew.KnotDictionary

    ''' <summary>
    ''' Order: expiry date and type, two dates, two raw doubles of 8 bytes each, then the knots
    ''' last.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      Write7BitInt(w, ExpiryDate)
      Write7BitInt(w, ExpiryType)
      Write7BitDatetime(w, TradeDate)
      Write7BitDatetime(w, Time)
      w.Write(TimeInYears)
      w.Write(UnderlyingCash)
      BaseKnots.Write(w)
    End Sub

    ''' <summary>
    ''' Mirrors Write. A new KnotDictionary is created before reading, so the previous dictionary
    ''' object is left untouched.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExpiryDate = Read7BitInt(r)
      ExpiryType = Read7BitInt(r)
      TradeDate = Read7BitDatetime(r)
      Time = Read7BitDatetime(r)
      TimeInYears = r.ReadDouble
      UnderlyingCash = r.ReadDouble
      BaseKnots = New MsgContractSkew.KnotDictionary
      BaseKnots.Read(r, piVersion)
    End Sub

    ''' <summary>
    ''' The knot elements are appended directly under this Expiry element, one Knot element each.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExpiryDate", ExpiryDate)
      SaveAttribute(node, "ExpiryType", ExpiryType)
      SaveAttribute(node, "TradeDate", TradeDate)
      SaveAttribute(node, "Time", Time)
      SaveAttribute(node, "TimeInYears", TimeInYears)
      SaveAttribute(node, "UnderlyingCash", UnderlyingCash)
      BaseKnots.SaveXML(node, "BaseKnots")
    End Sub
  End Class

    ''' <summary>
    ''' Volatility by strike (Nothing where the strike has no value).
    ''' </summary>
    Public Class KnotDictionary
      Inherits SortedDictionary(Of Double, Double?)
  
      ''' <summary>
      ''' Layout: a 7-bit count, then for each knot an 8-byte strike, a 1-byte flag, and an 8-byte
      ''' volatility only when the flag is True. For example, {95 → 0.2, 100 → Nothing} writes 2,
      ''' then 17 bytes and 9 bytes.
      ''' </summary>
      Public Sub Write(ByVal w As BinaryWriter)
        Write7BitInt(w, Count)
        ' SortedDictionary enumerates keys in ascending order, so knots are always written sorted
        ' by strike, whatever order they were added in.
        For Each kvp As KeyValuePair(Of Double, Double?) In Me
          w.Write(kvp.Key)
          w.Write(kvp.Value.HasValue)
          If kvp.Value.HasValue Then w.Write(kvp.Value.Value)
        Next
      End Sub
  
      ''' <summary>
      ''' Clear comes first, so the dictionary holds only what this payload contains.
      ''' </summary>
      Public Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
        Clear()
        Dim liCount As Integer = Read7BitInt(r)
        For i As Integer = 1 To liCount
          Dim ldKey As Double = r.ReadDouble
          ' Indexer assignment overwrites, so a strike that appears twice keeps the last value
          ' read instead of throwing as Add would. A False flag stores Nothing.
          If r.ReadBoolean Then Me(ldKey) = r.ReadDouble Else Me(ldKey) = Nothing
        Next
      End Sub
  
      ''' <summary>
      ''' One Knot element per entry, in ascending strike order. The Volatility attribute is left
      ''' out when the value is Nothing.
      ''' </summary>
      Public Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
        For Each kvp As KeyValuePair(Of Double, Double?) In Me
          Dim node As XmlNode = poParent.OwnerDocument.CreateElement("Knot")
          poParent.AppendChild(node)
          SaveAttribute(node, "Strike", kvp.Key)
          If kvp.Value.HasValue Then SaveAttribute(node, "Volatility", kvp.Value.Value)
        Next
      End Sub
    End Class
  
  ''' <summary>
  ''' Gives all header fields empty values and starts an empty expiry list.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    Delayed = False
    Mode = MarketMode.Unknown
    Expiries = New List(Of MsgContractSkew.Expiry)
  End Sub

  ''' <summary>
  ''' The header fields come first, then the expiry count and each Expiry block. ReadFields reads
  ''' the same order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteBoolean(w, Delayed)
    Write7BitInt(w, CInt(Mode))
    Write7BitInt(w, Expiries.Count)
    For Each loItem As MsgContractSkew.Expiry In Expiries
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' Mirrors WriteFields and rebuilds the expiry list from scratch.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    Delayed = ReadBoolean(r)
    Mode = CType(Read7BitInt(r), MarketMode)
    Expiries = New List(Of MsgContractSkew.Expiry)
    ' The bound is evaluated once before the loop, so the count is read before any expiry. A count
    ' of 0 leaves the list empty.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgContractSkew.Expiry
      loItem.Read(r, MessageVersion)
      Expiries.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Each expiry becomes an Expiry child containing its own Knot elements.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "Delayed", Delayed)
    SaveAttribute(node, "Mode", Mode.ToString)
    For Each loItem As MsgContractSkew.Expiry In Expiries
      loItem.SaveXML(node, "Expiry")
    Next
  End Sub

  ''' <summary>
  ''' The payload is WriteFields' output from a UTF-8 BinaryWriter.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parses with the same UTF-8 encoding used to build the payload.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns the OuterXml of a root element named after MessageType.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
