Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' An account's balance, margin and profit and loss.
''' </summary>
Public Class MsgAccountUpdate2
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  Public Status As AccountStatus
  Public Balance As Decimal
  Public Margin As Decimal
  Public AlertingMargin As Decimal
  Public PrevMargin As Decimal
  ''' <summary>
  ''' Starts at Date.MinValue after reset, like the two imported net-liq dates. All three go through
  ''' the 7-bit datetime writer and reader.
  ''' </summary>
  Public MarginTime As Date
  ''' <summary>
  ''' Nullable, unlike the other amounts, so it and WorkingDelta use the N variants of the decimal
  ''' write and read. SaveXMLFields leaves their attributes out while they are Nothing.
  ''' </summary>
  Public FilledDelta As Decimal?
  Public WorkingDelta As Decimal?
  Public MP As Decimal
  Public Premium As Decimal
  Public OvernightUPL As Decimal
  Public RPL As Decimal
  Public FeesAndCommissions As Decimal
  Public ImportedNetLiq As Decimal
  Public ImportedNetLiqDate As Date
  Public PrevImportedNetLiq As Decimal
  Public PrevImportedNetLiqDate As Date
  Public Important As Boolean
  Public Text As String

  Public Sub New()
    MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Empty state: blank strings, zero amounts, Date.MinValue for the three dates, NoStatus, and
  ''' Nothing rather than 0 for both deltas.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    Status = AccountStatus.NoStatus
    Balance = 0D
    Margin = 0D
    AlertingMargin = 0D
    PrevMargin = 0D
    MarginTime = Date.MinValue
    FilledDelta = Nothing
    WorkingDelta = Nothing
    MP = 0D
    Premium = 0D
    OvernightUPL = 0D
    RPL = 0D
    FeesAndCommissions = 0D
    ImportedNetLiq = 0D
    ImportedNetLiqDate = Date.MinValue
    PrevImportedNetLiq = 0D
    PrevImportedNetLiqDate = Date.MinValue
    Important = False
    Text = ""
  End Sub

  ''' <summary>
  ''' Wire order follows the field declarations. ReadFields must mirror it call for call, with the
  ''' same kind of reader for each field (7-bit int, decimal, nullable decimal, datetime, boolean,
  ''' short string). Otherwise every later field is read from the wrong bytes.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    ' Status goes out as its integer value. On reading, CType turns any integer back into
    ' AccountStatus without checking that a member with that value exists.
    Write7BitInt(w, CInt(Status))
    Write7BitDecimal(w, Balance)
    Write7BitDecimal(w, Margin)
    Write7BitDecimal(w, AlertingMargin)
    Write7BitDecimal(w, PrevMargin)
    Write7BitDatetime(w, MarginTime)
    Write7BitDecimalN(w, FilledDelta)
    Write7BitDecimalN(w, WorkingDelta)
    Write7BitDecimal(w, MP)
    Write7BitDecimal(w, Premium)
    Write7BitDecimal(w, OvernightUPL)
    Write7BitDecimal(w, RPL)
    Write7BitDecimal(w, FeesAndCommissions)
    Write7BitDecimal(w, ImportedNetLiq)
    Write7BitDatetime(w, ImportedNetLiqDate)
    Write7BitDecimal(w, PrevImportedNetLiq)
    Write7BitDatetime(w, PrevImportedNetLiqDate)
    WriteBoolean(w, Important)
    WriteShortString(w, Text)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    Status = CType(Read7BitInt(r), AccountStatus)
    Balance = Read7BitDecimal(r)
    Margin = Read7BitDecimal(r)
    AlertingMargin = Read7BitDecimal(r)
    PrevMargin = Read7BitDecimal(r)
    MarginTime = Read7BitDatetime(r)
    FilledDelta = Read7BitDecimalN(r)
    WorkingDelta = Read7BitDecimalN(r)
    MP = Read7BitDecimal(r)
    Premium = Read7BitDecimal(r)
    OvernightUPL = Read7BitDecimal(r)
    RPL = Read7BitDecimal(r)
    FeesAndCommissions = Read7BitDecimal(r)
    ImportedNetLiq = Read7BitDecimal(r)
    ImportedNetLiqDate = Read7BitDatetime(r)
    PrevImportedNetLiq = Read7BitDecimal(r)
    PrevImportedNetLiqDate = Read7BitDatetime(r)
    Important = ReadBoolean(r)
    Text = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    ' Enums are saved by name through ToString, e.g. NoStatus. A value with no matching member
    ' comes out as its number.
    SaveAttribute(node, "Status", Status.ToString)
    SaveAttribute(node, "Balance", Balance)
    SaveAttribute(node, "Margin", Margin)
    SaveAttribute(node, "AlertingMargin", AlertingMargin)
    SaveAttribute(node, "PrevMargin", PrevMargin)
    SaveAttribute(node, "MarginTime", MarginTime)
    ' Nothing leaves the attribute out. A set value is saved through ToString, so a delta of 0
    ' appears as "0" and stays distinct from an absent one.
    If FilledDelta IsNot Nothing Then SaveAttribute(node, "FilledDelta", FilledDelta.ToString)
    If WorkingDelta IsNot Nothing Then SaveAttribute(node, "WorkingDelta", WorkingDelta.ToString)
    SaveAttribute(node, "MP", MP)
    SaveAttribute(node, "Premium", Premium)
    SaveAttribute(node, "OvernightUPL", OvernightUPL)
    SaveAttribute(node, "RPL", RPL)
    SaveAttribute(node, "FeesAndCommissions", FeesAndCommissions)
    SaveAttribute(node, "ImportedNetLiq", ImportedNetLiq)
    SaveAttribute(node, "ImportedNetLiqDate", ImportedNetLiqDate)
    SaveAttribute(node, "PrevImportedNetLiq", PrevImportedNetLiq)
    SaveAttribute(node, "PrevImportedNetLiqDate", PrevImportedNetLiqDate)
    SaveAttribute(node, "Important", Important)
    SaveAttribute(node, "Text", Text)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The reader starts at offset 0 of pbData and consumes fields in WriteFields order, ending with
  ''' Text. Any bytes after Text are left unread.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns one element named after the message type with every field as an attribute, apart from
  ''' any delta that is Nothing.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
