Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Base of the chart data requests: what data, for which dates and which cache generation the client holds.
''' </summary>
Public MustInherit Class MsgChartDataRequestBase
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public DataType As ChartDataType
  Public RequestingApplication As ChartDataRequestApplication
  ''' <summary>
  ''' A single date kept apart from TradeDateStart and TradeDateEnd. It is written between
  ''' RequestingApplication and TradeDateStart.
  ''' </summary>
  Public TradeDate As Date
  Public TradeDateStart As Date
  Public TradeDateEnd As Date
  Public SessionStartTime As Date
  Public SessionEndTime As Date
  ''' <summary>
  ''' Written and read last, after the session times.
  ''' </summary>
  Public CurrentGeneration As Date

  ''' <summary>
  ''' Protected, so only subclasses build these requests; the arguments pass straight to Message.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  ''' <summary>
  ''' pbParse and pbKeepBinary are forwarded unchanged. The subclasses shown pass five arguments, so
  ''' they get True and False.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
    MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
  End Sub

  Protected Overrides Sub InitMessageData()
    RequestID = ""
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    DataType = ChartDataType.None
    ' Starts at enum value 0, whichever member that is.
    RequestingApplication = CType(0, ChartDataRequestApplication)
    TradeDate = Date.MinValue
    TradeDateStart = Date.MinValue
    TradeDateEnd = Date.MinValue
    SessionStartTime = Date.MinValue
    SessionEndTime = Date.MinValue
    CurrentGeneration = Date.MinValue
  End Sub

  ''' <summary>
  ''' Twelve fields: four short strings, two enum numbers, then six dates. Every request subclass
  ''' shown calls this unchanged, so editing it changes all of their layouts at once, and ReadFields
  ''' must change with it.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, RequestID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    Write7BitInt(w, CInt(DataType))
    Write7BitInt(w, CInt(RequestingApplication))
    Write7BitDatetime(w, TradeDate)
    Write7BitDatetime(w, TradeDateStart)
    Write7BitDatetime(w, TradeDateEnd)
    Write7BitDatetime(w, SessionStartTime)
    Write7BitDatetime(w, SessionEndTime)
    Write7BitDatetime(w, CurrentGeneration)
  End Sub

  ''' <summary>
  ''' Reads the twelve fields in exactly the order WriteFields writes them; each value starts where
  ''' the one before it ended.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    RequestID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    DataType = CType(Read7BitInt(r), ChartDataType)
    RequestingApplication = CType(Read7BitInt(r), ChartDataRequestApplication)
    TradeDate = Read7BitDatetime(r)
    TradeDateStart = Read7BitDatetime(r)
    TradeDateEnd = Read7BitDatetime(r)
    SessionStartTime = Read7BitDatetime(r)
    SessionEndTime = Read7BitDatetime(r)
    CurrentGeneration = Read7BitDatetime(r)
  End Sub

  ''' <summary>
  ''' Enums are saved by name here, although the bytes carry their numbers.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "DataType", DataType.ToString)
    SaveAttribute(node, "RequestingApplication", RequestingApplication.ToString)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "TradeDateStart", TradeDateStart)
    SaveAttribute(node, "TradeDateEnd", TradeDateEnd)
    SaveAttribute(node, "SessionStartTime", SessionStartTime)
    SaveAttribute(node, "SessionEndTime", SessionEndTime)
    SaveAttribute(node, "CurrentGeneration", CurrentGeneration)
  End Sub

End Class
