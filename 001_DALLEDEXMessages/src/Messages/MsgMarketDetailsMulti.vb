Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Several market details of one contract, the answer to a market filter request.
''' </summary>
Public Class MsgMarketDetailsMulti
  Inherits MessageArray

  ''' <summary>
  ''' Version stamped on messages built here; the data constructor also passes the sender's version
  ''' to MessageArray.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public FilterID As String
  Public RequestID As String
  Public Expired As Boolean
  Public Series As String
  Public Status As Integer

  Public Sub New()
    MyBase.New(MessageType.MarketDetailsMulti, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDetailsMulti, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The base reset runs first, then the fields declared here go back to empty.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    ExchangeID = ""
    ContractID = ""
    FilterID = ""
    RequestID = ""
    Expired = False
    Series = ""
    Status = 0
  End Sub

  ''' <summary>
  ''' Only the fields declared in this class are written here, in an order ReadFields must mirror;
  ''' this class does not override the byte and XML building.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, FilterID)
    WriteShortString(w, RequestID)
    ' Expired is a single boolean; Status follows as a 7-bit integer.
    WriteBoolean(w, Expired)
    WriteShortString(w, Series)
    Write7BitInt(w, Status)
  End Sub

  ''' <summary>
  ''' Reads the same seven fields in the same order WriteFields wrote them.
  ''' </summary>
  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    FilterID = ReadShortString(r)
    RequestID = ReadShortString(r)
    Expired = ReadBoolean(r)
    Series = ReadShortString(r)
    Status = Read7BitInt(r)
  End Sub

  ''' <summary>
  ''' Each field becomes an attribute on the node passed in; this class creates no elements of its
  ''' own.
  ''' </summary>
  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "FilterID", FilterID)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "Expired", Expired)
    SaveAttribute(node, "Series", Series)
    SaveAttribute(node, "Status", Status)
  End Sub

End Class
