Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' An array of TimingData records, each holding four dates: server last, server now, client last
''' and client now. Every record is written, read and saved to XML in the same way.
''' </summary>
Public Class MsgNetworkMonitorTimingResponse
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' An empty array after InitMessageData, never Nothing, so WriteFields can take Data.Length
  ''' directly.
  ''' </summary>
  Public Data As MsgNetworkMonitorTimingResponse.TimingData()

  Public Sub New()
    MyBase.New(MessageType.NetworkMonitorTimingResponse, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.NetworkMonitorTimingResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Public Class TimingData
    Public ServerLast As Date = Date.MinValue
    Public ServerNow As Date = Date.MinValue
    Public ClientLast As Date = Date.MinValue
    Public ClientNow As Date = Date.MinValue

    ''' <summary>
    ''' Writes the four dates in a fixed order; Read must match it.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      Write7BitDatetime(w, ServerLast)
      Write7BitDatetime(w, ServerNow)
      Write7BitDatetime(w, ClientLast)
      Write7BitDatetime(w, ClientNow)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ServerLast = Read7BitDatetime(r)
      ServerNow = Read7BitDatetime(r)
      ClientLast = Read7BitDatetime(r)
      ClientNow = Read7BitDatetime(r)
    End Sub

    ''' <summary>
    ''' Creates the child element through the parent's owning document, so it belongs to the same
    ''' XmlDocument, and then appends it.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ServerLast", ServerLast)
      SaveAttribute(node, "ServerNow", ServerNow)
      SaveAttribute(node, "ClientLast", ClientLast)
      SaveAttribute(node, "ClientNow", ClientNow)
    End Sub
  End Class

  Protected Overrides Sub InitMessageData()
    Data = New MsgNetworkMonitorTimingResponse.TimingData() {}
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    ' The count comes first, then each record in array order.
    Write7BitInt(w, Data.Length)
    For Each loItem As MsgNetworkMonitorTimingResponse.TimingData In Data
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ' Sizes the array to the count read: 3 gives indexes 0 to 2, and 0 gives Data(-1), an empty
    ' array.
    ReDim Data(Read7BitInt(r) - 1)
    For i As Integer = 0 To Data.Length - 1
      ' A new record is made for each slot, so no record is shared between entries.
      Data(i) = New MsgNetworkMonitorTimingResponse.TimingData
      Data(i).Read(r, MessageVersion)
    Next
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    ' Each record becomes a TimingData child element of the message element.
    For Each loItem As MsgNetworkMonitorTimingResponse.TimingData In Data
      loItem.SaveXML(node, "TimingData")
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
