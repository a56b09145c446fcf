Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Saved contract data (model series) of a firm or user, per expiry.
''' </summary>
Public Class MsgUserContractDataHistory
  Inherits Message

  ''' <summary>
  ''' Version sent with messages built here and handed to the base beside the received version when
  ''' parsing.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public FirmID As String
  Public UserID As String
  Public ExchangeID As String
  Public ContractID As String
  Public Status As Integer
  Public Expired As Boolean
  ''' <summary>
  ''' Uses this class's own nested SeriesItem, a type distinct from MsgUserContractData.SeriesItem
  ''' though laid out the same, so items of one cannot go into the other's list.
  ''' </summary>
  Public Series As List(Of MsgUserContractDataHistory.SeriesItem)

  Public Sub New()
    MyBase.New(MessageType.UserContractDataHistory, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserContractDataHistory, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' A series with its expiry rows, written inline in the message body right after the series
  ''' count.
  ''' </summary>
  Public Class SeriesItem
    Public UniqueID As String = ""
    Public FirmID As String = ""
    Public ExchangeID As String = ""
    Public ContractID As String = ""
    ''' <summary>
    ''' Starts as an empty list, so Write can emit a zero count for a series that never had expiries
    ''' added.
    ''' </summary>
    Public Expiries As List(Of MsgUserContractDataHistory.ExpiryItem) = New List(Of MsgUserContractDataHistory.ExpiryItem)

    ''' <summary>
    ''' Order is UniqueID, FirmID, ExchangeID, ContractID, the expiry count, then the expiries; Read
    ''' expects this same order.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, UniqueID)
      WriteShortString(w, FirmID)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, ContractID)
      Write7BitInt(w, Expiries.Count)
      For Each loItem As MsgUserContractDataHistory.ExpiryItem In Expiries
        loItem.Write(w)
      Next
    End Sub

    ''' <summary>
    ''' piVersion comes from the enclosing message and is forwarded unchanged to every
    ''' ExpiryItem.Read.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      UniqueID = ReadShortString(r)
      FirmID = ReadShortString(r)
      ExchangeID = ReadShortString(r)
      ContractID = ReadShortString(r)
      Expiries = New List(Of MsgUserContractDataHistory.ExpiryItem)
      ' Read7BitInt is called once to fix the loop bound: a count of 0 reads nothing, and a count
      ' of 2 reads two expiries.
      For i As Integer = 1 To Read7BitInt(r)
        Dim loItem As New MsgUserContractDataHistory.ExpiryItem
        loItem.Read(r, piVersion)
        Expiries.Add(loItem)
      Next
    End Sub

    ''' <summary>
    ''' Adds an element named psName to poParent, created through poParent's owning document, and
    ''' places each expiry under it as an ExpiryItem element.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "UniqueID", UniqueID)
      SaveAttribute(node, "FirmID", FirmID)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "ContractID", ContractID)
      For Each loItem As MsgUserContractDataHistory.ExpiryItem In Expiries
        loItem.SaveXML(node, "ExpiryItem")
      Next
    End Sub
  End Class

  ''' <summary>
  ''' A dated data row with a deletion flag and the time, type and user of its last update.
  ''' </summary>
  Public Class ExpiryItem
    Public ExpiryDate As Integer = 0
    Public TradeDate As Date = Date.MinValue
    Public Data As String = ""
    Public Deleted As Boolean = False
    Public UpdateTime As Date = Date.MinValue
    Public UpdateType As String = ""
    Public UpdateUser As String = ""
    Public UserName As String = ""

    ''' <summary>
    ''' Writes eight fields in a fixed order, including two dates through Write7BitDatetime; Read
    ''' must consume them in the same order.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      Write7BitInt(w, ExpiryDate)
      Write7BitDatetime(w, TradeDate)
      WriteShortString(w, Data)
      WriteBoolean(w, Deleted)
      Write7BitDatetime(w, UpdateTime)
      WriteShortString(w, UpdateType)
      WriteShortString(w, UpdateUser)
      WriteShortString(w, UserName)
    End Sub

    ''' <summary>
    ''' Exact mirror of Write; a field read out of order shifts everything after it, including later
    ''' expiries and series.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExpiryDate = Read7BitInt(r)
      TradeDate = Read7BitDatetime(r)
      Data = ReadShortString(r)
      Deleted = ReadBoolean(r)
      UpdateTime = Read7BitDatetime(r)
      UpdateType = ReadShortString(r)
      UpdateUser = ReadShortString(r)
      UserName = ReadShortString(r)
    End Sub

    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExpiryDate", ExpiryDate)
      SaveAttribute(node, "TradeDate", TradeDate)
      SaveAttribute(node, "Data", Data)
      SaveAttribute(node, "Deleted", Deleted)
      SaveAttribute(node, "UpdateTime", UpdateTime)
      SaveAttribute(node, "UpdateType", UpdateType)
      SaveAttribute(node, "UpdateUser", UpdateUser)
      SaveAttribute(node, "UserName", UserName)
    End Sub
  End Class

  ''' <summary>
  ''' Starts the body with empty strings, zero Status, False Expired and an empty Series list.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    RequestID = ""
    FirmID = ""
    UserID = ""
    ExchangeID = ""
    ContractID = ""
    Status = 0
    Expired = False
    Series = New List(Of MsgUserContractDataHistory.SeriesItem)
  End Sub

  ''' <summary>
  ''' The body is five strings, Status, Expired and a series count, followed by each series with its
  ''' expiries inline.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, RequestID)
    WriteShortString(w, FirmID)
    WriteShortString(w, UserID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, Status)
    WriteBoolean(w, Expired)
    Write7BitInt(w, Series.Count)
    For Each loItem As MsgUserContractDataHistory.SeriesItem In Series
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' Replaces Series with a new list built from the stream, reading each series with this message's
  ''' MessageVersion.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    RequestID = ReadShortString(r)
    FirmID = ReadShortString(r)
    UserID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    Status = Read7BitInt(r)
    Expired = ReadBoolean(r)
    Series = New List(Of MsgUserContractDataHistory.SeriesItem)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgUserContractDataHistory.SeriesItem
      loItem.Read(r, MessageVersion)
      Series.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Scalars become attributes on the root; every series appends a SeriesItem child that carries
  ''' its own ExpiryItem children.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "FirmID", FirmID)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "Status", Status)
    SaveAttribute(node, "Expired", Expired)
    For Each loItem As MsgUserContractDataHistory.SeriesItem In Series
      loItem.SaveXML(node, "SeriesItem")
    Next
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named UserContractDataHistory, and its markup includes the nested series
  ''' and expiry elements.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
