Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The order updates of one account and market.
''' </summary>
Public Class MsgOrderUpdateMultiD
  Inherits MessageArray

  ''' <summary>
  ''' Version this class writes, passed to the MessageArray constructor; the parsing constructor
  ''' also passes the version of the incoming bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  Public MarketID As String
  Public Historical As Boolean

  Public Sub New()
    MyBase.New(MessageType.OrderUpdateMultiD, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateMultiD, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    AccountID = ""
    MarketID = ""
    Historical = False
  End Sub

  ''' <summary>
  ''' Nothing from the base class is written here, only the three header values; ReadFields reads
  ''' those same three in the same order.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, MarketID)
    WriteBoolean(w, Historical)
  End Sub

  ''' <summary>
  ''' Must keep WriteFields' order of account, market, then the flag, because each read takes the
  ''' next value in the stream.
  ''' </summary>
  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    MarketID = ReadShortString(r)
    Historical = ReadBoolean(r)
  End Sub

  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "MarketID", MarketID)
    ' Historical is passed as a Boolean value, not converted to a string first.
    SaveAttribute(node, "Historical", Historical)
  End Sub

End Class
