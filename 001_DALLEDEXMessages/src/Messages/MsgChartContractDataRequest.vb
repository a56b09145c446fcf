Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Holds no fields of its own. Bytes and XML come entirely from MsgChartDataRequestBase, so this
''' request differs from its siblings only by MessageType.
''' </summary>
Public Class MsgChartContractDataRequest
  Inherits MsgChartDataRequestBase

  Private Const mciMessageVersion As Short = 1


  Public Sub New()
    MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
  End Sub

  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    MyBase.WriteFields(w)
  End Sub

  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    MyBase.ReadFields(r)
  End Sub

  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    MyBase.SaveXMLFields(node)
  End Sub

  ''' <summary>
  ''' MsgChartDataRequestBase does not build bytes itself. This method supplies the stream, and
  ''' WriteFields fills it through the override, which calls the base.
  ''' </summary>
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
