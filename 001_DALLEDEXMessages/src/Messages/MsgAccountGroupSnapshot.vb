Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The totals of a group of accounts.
''' </summary>
Public Class MsgAccountGroupSnapshot
  Inherits Message

  ''' <summary>
  ''' Passed to Message as the latest version, next to the version the received bytes carry.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  ''' <summary>
  ''' These are the IDs of the accounts in the group. AccountID holds the group's own ID.
  ''' </summary>
  Public AccountList As List(Of String)
  ''' <summary>
  ''' Status goes on the wire as its Int32 value. Reading uses CType, so a number with no name
  ''' becomes an unnamed enum value rather than an error.
  ''' </summary>
  Public Status As AccountStatus
  Public Balance As Decimal
  Public Margin As Decimal
  Public AvailableCash As Decimal
  Public Premium As Decimal
  Public UPL As Decimal
  Public OvernightUPL As Decimal
  Public RPL As Decimal
  Public FeesAndCommissions As Decimal
  Public Important As Boolean
  Public Text As String

  Public Sub New()
    MyBase.New(MessageType.AccountGroupSnapshot, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountGroupSnapshot, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
    ' A fresh list is created on each init, so separate messages never share one list.
    AccountList = New List(Of String)
    Status = AccountStatus.NoStatus
    Balance = 0D
    Margin = 0D
    AvailableCash = 0D
    Premium = 0D
    UPL = 0D
    OvernightUPL = 0D
    RPL = 0D
    FeesAndCommissions = 0D
    Important = False
    Text = ""
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    ' The list is written right after AccountID. ReadStringList must be read in the same place.
    WriteStringList(w, AccountList)
    Write7BitInt(w, CInt(Status))
    ' The eight amounts follow in this fixed order: Balance, Margin, AvailableCash, Premium, UPL,
    ' OvernightUPL, RPL, FeesAndCommissions. ReadFields reads them in the same sequence, so moving
    ' one shifts every later field.
    Write7BitDecimal(w, Balance)
    Write7BitDecimal(w, Margin)
    Write7BitDecimal(w, AvailableCash)
    Write7BitDecimal(w, Premium)
    Write7BitDecimal(w, UPL)
    Write7BitDecimal(w, OvernightUPL)
    Write7BitDecimal(w, RPL)
    Write7BitDecimal(w, FeesAndCommissions)
    ' Important and Text come last. Text is written as a short string after the flag.
    WriteBoolean(w, Important)
    WriteShortString(w, Text)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    AccountList = ReadStringList(r)
    ' Status is read back as an Int32 and cast to AccountStatus, mirroring the write.
    Status = CType(Read7BitInt(r), AccountStatus)
    Balance = Read7BitDecimal(r)
    Margin = Read7BitDecimal(r)
    AvailableCash = Read7BitDecimal(r)
    Premium = Read7BitDecimal(r)
    UPL = Read7BitDecimal(r)
    OvernightUPL = Read7BitDecimal(r)
    RPL = Read7BitDecimal(r)
    FeesAndCommissions = Read7BitDecimal(r)
    Important = ReadBoolean(r)
    Text = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    ' The list is traced as one comma-joined attribute. For example, the IDs A and B give "A,B".
    SaveAttribute(node, "AccountList", String.Join(",", AccountList))
    ' Status.ToString gives the enum name, or the number for a value with no name.
    SaveAttribute(node, "Status", Status.ToString)
    SaveAttribute(node, "Balance", Balance)
    SaveAttribute(node, "Margin", Margin)
    SaveAttribute(node, "AvailableCash", AvailableCash)
    SaveAttribute(node, "Premium", Premium)
    SaveAttribute(node, "UPL", UPL)
    SaveAttribute(node, "OvernightUPL", OvernightUPL)
    SaveAttribute(node, "RPL", RPL)
    SaveAttribute(node, "FeesAndCommissions", FeesAndCommissions)
    SaveAttribute(node, "Important", Important)
    SaveAttribute(node, "Text", Text)
  End Sub

  ''' <summary>
  ''' The body is only what WriteFields emits. The type and version are not included in these bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parsing reads every field from the start of pbData and ignores any trailing bytes.
  ''' </summary>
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
