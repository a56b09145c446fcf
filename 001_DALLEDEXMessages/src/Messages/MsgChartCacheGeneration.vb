Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The current chart cache generation of each exchange; older cached data is stale.
''' </summary>
Public Class MsgChartCacheGeneration
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public ExchangeGenerations As List(Of MsgChartCacheGeneration.ExchangeGeneration)

  Public Sub New()
    MyBase.New(MessageType.ChartCacheGeneration, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ChartCacheGeneration, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One entry: the exchange ID and its generation date, written and read in that order.
  ''' </summary>
  Public Class ExchangeGeneration
    Public ExchangeID As String = ""
    Public Generation As Date = Date.MinValue

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, ExchangeID)
      Write7BitDatetime(w, Generation)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExchangeID = ReadShortString(r)
      Generation = Read7BitDatetime(r)
    End Sub

    ''' <summary>
    ''' poParent must belong to a document, because the child element is created through its
    ''' OwnerDocument. In BuildMessageXML the parent is the root of a fresh XmlDocument.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "Generation", Generation)
    End Sub
  End Class

  Protected Overrides Sub InitMessageData()
    ' Starts as an empty list rather than Nothing, so a message with no entries can still be
    ' written, with a count of 0.
    ExchangeGenerations = New List(Of MsgChartCacheGeneration.ExchangeGeneration)
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    ' The count goes first so the reader knows how many entries follow; nothing else marks the end
    ' of the list.
    Write7BitInt(w, ExchangeGenerations.Count)
    For Each loItem As MsgChartCacheGeneration.ExchangeGeneration In ExchangeGenerations
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeGenerations = New List(Of MsgChartCacheGeneration.ExchangeGeneration)
    ' The loop bound is read once when the loop starts. A count of 2 reads two entries; a count of
    ' 0 reads none and leaves the list empty.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgChartCacheGeneration.ExchangeGeneration
      loItem.Read(r, MessageVersion)
      ExchangeGenerations.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Each entry becomes its own ExchangeGeneration child element. The message element itself gets
  ''' no attributes here.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    For Each loItem As MsgChartCacheGeneration.ExchangeGeneration In ExchangeGenerations
      loItem.SaveXML(node, "ExchangeGeneration")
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
