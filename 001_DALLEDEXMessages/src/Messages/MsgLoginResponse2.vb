Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The answer to a login: the result, the user and firm, the server, the exchanges and any messages that go with it.
''' </summary>
Public Class MsgLoginResponse2
  Inherits Message

  ''' <summary>
  ''' The version this class writes. It is passed to the base next to the version of any received
  ''' bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Starts at the enum's zero value, whatever member that is, and is sent as its integer.
  ''' </summary>
  Public Result As LoginResult
  Public UserID As String
  Public Username As String
  Public Roles As String
  Public Firm As String
  Public FirmID As String
  Public ParentFirm As String
  Public ParentFirmID As String
  ''' <summary>
  ''' Date.MinValue until set. It is sent with Write7BitDatetime and read back with
  ''' Read7BitDatetime.
  ''' </summary>
  Public PwdExpiresAt As Date
  Public AutoPull As Integer
  Public BrandName As String
  Public ServerName As String
  Public ServerVersion As String
  Public PwdComplexity As Boolean
  Public PwdExpireDays As Integer
  Public PwdHistoryDays As Integer
  ''' <summary>
  ''' Exchange entries, each written by its own Write. InitMessageData and ReadFields each put a new
  ''' list here, so WriteFields can take its Count without a null check.
  ''' </summary>
  Public Exchanges As List(Of MsgLoginResponse2.Exchange)
  ''' <summary>
  ''' Other messages carried inside this one. Each is written by WriteMessage and read back by
  ''' ReadMessage.
  ''' </summary>
  Public Messages As List(Of Message)

  Public Sub New()
    MyBase.New(MessageType.LoginResponse2, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.LoginResponse2, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One exchange entry. Its seven fields have defaults so a new entry can be written at once, and
  ''' Write, Read and SaveXML all keep the same field order.
  ''' </summary>
  Public Class Exchange
    Public ExchangeID As String = ""
    Public Description As String = ""
    Public Disabled As Boolean = False
    Public ContractType As ContractType = ContractType.Undefined
    Public UDS As Boolean = False
    Public ClearingExchange As String = ""
    Public MarketDataType As MarketDataType = MarketDataType.None

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, Description)
      WriteBoolean(w, Disabled)
      Write7BitInt(w, CInt(ContractType))
      WriteBoolean(w, UDS)
      WriteShortString(w, ClearingExchange)
      Write7BitInt(w, CInt(MarketDataType))
    End Sub

    ''' <summary>
    ''' Must read in Write's order. ContractType and MarketDataType come back through CType, which
    ''' keeps numbers the enums don't define.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExchangeID = ReadShortString(r)
      Description = ReadShortString(r)
      Disabled = ReadBoolean(r)
      ContractType = CType(Read7BitInt(r), ContractType)
      UDS = ReadBoolean(r)
      ClearingExchange = ReadShortString(r)
      MarketDataType = CType(Read7BitInt(r), MarketDataType)
    End Sub

    ''' <summary>
    ''' Each exchange becomes its own child element, with its enums saved by name.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "Description", Description)
      SaveAttribute(node, "Disabled", Disabled)
      SaveAttribute(node, "ContractType", ContractType.ToString)
      SaveAttribute(node, "UDS", UDS)
      SaveAttribute(node, "ClearingExchange", ClearingExchange)
      SaveAttribute(node, "MarketDataType", MarketDataType.ToString)
    End Sub
  End Class

  Protected Overrides Sub InitMessageData()
    Result = CType(0, LoginResult)
    UserID = ""
    Username = ""
    Roles = ""
    Firm = ""
    FirmID = ""
    ParentFirm = ""
    ParentFirmID = ""
    PwdExpiresAt = Date.MinValue
    AutoPull = 0
    BrandName = ""
    ServerName = ""
    ServerVersion = ""
    PwdComplexity = False
    PwdExpireDays = 0
    PwdHistoryDays = 0
    Exchanges = New List(Of MsgLoginResponse2.Exchange)
    Messages = New List(Of Message)
  End Sub

  ''' <summary>
  ''' Wire layout; ReadFields mirrors it field for field. Each list is written as its count followed
  ''' by its items, so the reader knows how many to take. For example, two exchanges and no messages
  ''' give count 2, two exchange records, then count 0.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    Write7BitInt(w, CInt(Result))
    WriteShortString(w, UserID)
    WriteShortString(w, Username)
    WriteShortString(w, Roles)
    WriteShortString(w, Firm)
    WriteShortString(w, FirmID)
    WriteShortString(w, ParentFirm)
    WriteShortString(w, ParentFirmID)
    Write7BitDatetime(w, PwdExpiresAt)
    Write7BitInt(w, AutoPull)
    WriteShortString(w, BrandName)
    WriteShortString(w, ServerName)
    WriteShortString(w, ServerVersion)
    WriteBoolean(w, PwdComplexity)
    Write7BitInt(w, PwdExpireDays)
    Write7BitInt(w, PwdHistoryDays)
    Write7BitInt(w, Exchanges.Count)
    For Each loItem As MsgLoginResponse2.Exchange In Exchanges
      loItem.Write(w)
    Next
    Write7BitInt(w, Messages.Count)
    For Each loItem As Message In Messages
      WriteMessage(w, loItem)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Result = CType(Read7BitInt(r), LoginResult)
    UserID = ReadShortString(r)
    Username = ReadShortString(r)
    Roles = ReadShortString(r)
    Firm = ReadShortString(r)
    FirmID = ReadShortString(r)
    ParentFirm = ReadShortString(r)
    ParentFirmID = ReadShortString(r)
    PwdExpiresAt = Read7BitDatetime(r)
    AutoPull = Read7BitInt(r)
    BrandName = ReadShortString(r)
    ServerName = ReadShortString(r)
    ServerVersion = ReadShortString(r)
    PwdComplexity = ReadBoolean(r)
    PwdExpireDays = Read7BitInt(r)
    PwdHistoryDays = Read7BitInt(r)
    Exchanges = New List(Of MsgLoginResponse2.Exchange)
    ' The upper bound is read once when the loop starts. A count of 0 runs no iterations and
    ' leaves the list empty.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgLoginResponse2.Exchange
      loItem.Read(r, MessageVersion)
      Exchanges.Add(loItem)
    Next
    Messages = New List(Of Message)
    For i As Integer = 1 To Read7BitInt(r)
      ' A Nothing from ReadMessage is skipped rather than stored, so the list can end up shorter
      ' than the count written. Three sent, with one coming back as Nothing, leaves two.
      Dim loItem As Message = ReadMessage(r)
      If loItem IsNot Nothing Then Messages.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Scalars become attributes of the message element. Each exchange becomes a child Exchange
  ''' element, and each nested message adds its own XML through AppendXML.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Result", Result.ToString)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "Username", Username)
    SaveAttribute(node, "Roles", Roles)
    SaveAttribute(node, "Firm", Firm)
    SaveAttribute(node, "FirmID", FirmID)
    SaveAttribute(node, "ParentFirm", ParentFirm)
    SaveAttribute(node, "ParentFirmID", ParentFirmID)
    SaveAttribute(node, "PwdExpiresAt", PwdExpiresAt)
    SaveAttribute(node, "AutoPull", AutoPull)
    SaveAttribute(node, "BrandName", BrandName)
    SaveAttribute(node, "ServerName", ServerName)
    SaveAttribute(node, "ServerVersion", ServerVersion)
    SaveAttribute(node, "PwdComplexity", PwdComplexity)
    SaveAttribute(node, "PwdExpireDays", PwdExpireDays)
    SaveAttribute(node, "PwdHistoryDays", PwdHistoryDays)
    For Each loItem As MsgLoginResponse2.Exchange In Exchanges
      loItem.SaveXML(node, "Exchange")
    Next
    For Each loItem As Message In Messages
      AppendXML(node, loItem.ToXML)
    Next
  End Sub

  ''' <summary>
  ''' Writes the fields into an in-memory stream with UTF-8 string encoding and returns every byte
  ''' written.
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

  ''' <summary>
  ''' The root element is named after MessageType, and only that element's OuterXml is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
