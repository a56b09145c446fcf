Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The history of one order: its states, oldest first.
''' </summary>
Public Class MsgOrderHistory2
  Inherits MessageArray

  ''' <summary>
  ''' Layout version this class writes, handed to the base MessageArray.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  Public MarketID As String
  Public UniqueID As String

  Public Sub New()
    MyBase.New(MessageType.OrderHistory2, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderHistory2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The base reset runs first, so MessageArray's own state is cleared before these three strings
  ''' are emptied.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    AccountID = ""
    MarketID = ""
    UniqueID = ""
  End Sub

  ''' <summary>
  ''' These override MessageArray's hooks and write only AccountID, MarketID and UniqueID, in that
  ''' order.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, MarketID)
    WriteShortString(w, UniqueID)
  End Sub

  ''' <summary>
  ''' Must read the three strings in the same order WriteFields wrote them.
  ''' </summary>
  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    MarketID = ReadShortString(r)
    UniqueID = ReadShortString(r)
  End Sub

  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "UniqueID", UniqueID)
  End Sub

End Class
