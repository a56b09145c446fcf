Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The state of a market as a list of market messages (details, depth, trades, settlement...).
''' </summary>
Public Class MsgMarketSnapshotD
  Inherits MessageArray

  Private Const mciMessageVersion As Short = 1

  Public MarketID As String

  Public Sub New()
    MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    MarketID = ""
  End Sub

  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
  End Sub

  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
  End Sub

  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
  End Sub

End Class
