''' <summary>
''' Reports a market-by-order rejection for a market at a given Time and MarketMode. The market is
''' written as MarketIdent, and MarketID follows as a short string only when MarketIdent is 0. With
''' MarketIdent 12 the payload goes straight on to Time, and parsing leaves MarketID as it was; with
''' 0, the ID string is read before Time. Time and Mode use the 7-bit helpers, and Mode is cast back
''' to MarketMode on read. InitMessageData sets nothing, so fields start at their type defaults.
''' BuildMessageXML emits all four values.
''' </summary>
Public Class MsgMarketByOrderReject
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 1

    Public Time As DateTime
    Public Mode As MarketMode

    Public Sub New()
      MyBase.New(MessageType.MarketByOrderReject, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.MarketByOrderReject, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim moStream As New IO.MemoryStream
      Dim moWriter As New IO.BinaryWriter(moStream, Text.Encoding.UTF8)

      Write7BitInt(moWriter, MarketIdent)

      If MarketIdent = 0 Then
        WriteShortString(moWriter, MarketID)
      End If

      Write7BitDatetime(moWriter, Time)
      Write7BitInt(moWriter, Mode)

      Return moStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim moStream As New IO.MemoryStream(pbData)
      Dim moReader As New IO.BinaryReader(moStream, Text.Encoding.UTF8)

      MarketIdent = Read7BitInt(moReader)

      If MarketIdent = 0 Then
        MarketID = ReadShortString(moReader)
      End If

      Time = Read7BitDatetime(moReader)
      Mode = CType(Read7BitInt(moReader), MarketMode)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
      Dim xml As New Xml.XmlDocument
      Dim node As Xml.XmlNode = xml.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

      xml.AppendChild(node)

      XMLUtil.SaveAttribute(node, "MarketID", MarketID)
      XMLUtil.SaveAttribute(node, "MarketIdent", MarketIdent)
      XMLUtil.SaveAttribute(node, "Time", Time.ToString)
      XMLUtil.SaveAttribute(node, "Mode", Mode.ToString)

      Return node.OuterXml

    End Function

  End Class
