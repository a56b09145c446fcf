Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The exchanges the front-end knows.
''' </summary>
Public Class MsgRTDExchangeList
  Inherits Message

  ''' <summary>
  ''' Version stamped on lists built here; the parsing constructor passes it to the base class with
  ''' the version read off the wire.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Items keep the order in which they will be sent. WriteFields writes the count ahead of them.
  ''' </summary>
  Public Items As List(Of MsgRTDExchangeList.Item)

  Public Sub New()
    MyBase.New(MessageType.RTDExchangeList, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDExchangeList, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One exchange entry: the ID and then the description, both short strings. Write and Read must
  ''' keep that order.
  ''' </summary>
  Public Class Item
    Public ExchangeID As String = ""
    Public Description As String = ""

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, Description)
    End Sub

    ''' <summary>
    ''' piVersion arrives from ReadFields as MessageVersion. The reads follow Write's order.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExchangeID = ReadShortString(r)
      Description = ReadShortString(r)
    End Sub

    ''' <summary>
    ''' poParent must sit in a document, because the child is made through its OwnerDocument. The
    ''' child is appended first and then gets its attributes.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "Description", Description)
    End Sub
  End Class

    ''' <summary>
    ''' Returns the list's own enumerator, so changing Items while enumerating throws on the next
    ''' step.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of Item)
      Return Items.GetEnumerator
    End Function
  
  Protected Overrides Sub InitMessageData()
    Items = New List(Of MsgRTDExchangeList.Item)
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    ' No ID precedes the count, so the body begins directly with the number of entries. An empty
    ' list writes only a 0.
    Write7BitInt(w, Items.Count)
    For Each loItem As MsgRTDExchangeList.Item In Items
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ' Replaces Items instead of appending to the old list.
    Items = New List(Of MsgRTDExchangeList.Item)
    ' The bound is evaluated once. A count of 2 reads two entries, and 0 or less reads none.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgRTDExchangeList.Item
      loItem.Read(r, MessageVersion)
      Items.Add(loItem)
    Next
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    For Each loItem As MsgRTDExchangeList.Item In Items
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
    ' The root element is named after the message type and has one Item child per entry. Only that
    ' element's markup is returned.
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
