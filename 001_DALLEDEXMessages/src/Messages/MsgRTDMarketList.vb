Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The markets of a contract.
''' </summary>
Public Class MsgRTDMarketList
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public StrategyType As StrategyType
  ''' <summary>
  ''' Holds the markets in the order they are sent; written with a count prefix and read back into a
  ''' fresh list.
  ''' </summary>
  Public Items As List(Of MsgRTDMarketList.Item)

  Public Sub New()
    MyBase.New(MessageType.RTDMarketList, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDMarketList, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One market entry that writes, reads and saves itself, so the outer message only loops over its
  ''' list.
  ''' </summary>
  Public Class Item
    Public MarketID As String = ""
    Public Description As String = ""

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, MarketID)
      WriteShortString(w, Description)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MarketID = ReadShortString(r)
      Description = ReadShortString(r)
    End Sub

    ''' <summary>
    ''' Creates a child element named psName through the parent's OwnerDocument, appends it under
    ''' poParent, then adds the two attributes; the outer message passes "Item" as the name.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "Description", Description)
    End Sub
  End Class

    ''' <summary>
    ''' Returns the list's own enumerator, so callers can loop over the message's items directly;
    ''' Items must not be Nothing, as InitMessageData and ReadFields ensure.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of Item)
      Return Items.GetEnumerator
    End Function
  
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    StrategyType = StrategyType.None
    Items = New List(Of MsgRTDMarketList.Item)
  End Sub

  ''' <summary>
  ''' Writes the item count before the items so ReadFields knows how many to read; with two markets
  ''' the body ends with the count 2 and then two pairs of short strings.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, CInt(StrategyType))
    Write7BitInt(w, Items.Count)
    For Each loItem As MsgRTDMarketList.Item In Items
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    StrategyType = CType(Read7BitInt(r), StrategyType)
    Items = New List(Of MsgRTDMarketList.Item)
    ' The upper bound is evaluated once, so the count read here fixes the number of items; a count
    ' of 0 reads none and leaves Items empty, and the list is replaced rather than added to.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgRTDMarketList.Item
      loItem.Read(r, MessageVersion)
      Items.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Items become child elements named Item in list order; the count is not saved, as it follows
  ''' from the number of children.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
    For Each loItem As MsgRTDMarketList.Item In Items
      loItem.SaveXML(node, "Item")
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

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
