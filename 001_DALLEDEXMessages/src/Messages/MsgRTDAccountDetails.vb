Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' An account's name, firm, mode and warning thresholds for Excel.
''' </summary>
Public Class MsgRTDAccountDetails
  Inherits MsgRTDAccountBase

  Private Const mciMessageVersion As Short = 1

  Public Name As String
  Public Firm As String
  ''' <summary>
  ''' The four thresholds and MaxPosition are plain integers written in 7-bit form.
  ''' </summary>
  Public WarningThresholdMargin As Integer
  Public WarningThresholdPL As Integer
  Public WarningThresholdLossLimit As Integer
  Public WarningThresholdWorst As Integer
  ''' <summary>
  ''' Sent as its integer value; AccountMode.Unknown is the empty value.
  ''' </summary>
  Public Mode As AccountMode
  Public MaxPosition As Integer

  Public Sub New()
    MyBase.New(MessageType.rtdAccountDetails, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.rtdAccountDetails, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Me.New() runs first so type, category and version are set, then each field is overwritten; the
  ''' argument order here (ID, Name, Number, Firm) differs from the wire order (ID, Number, Name,
  ''' Firm).
  ''' </summary>
  Public Sub New(ByVal pAccountID As String, ByVal pName As String, ByVal pAccountNumber As String, ByVal pFirm As String, ByVal pWarningThresholdMargin As Integer, ByVal pWarningThresholdPL As Integer, ByVal pWarningThresholdLossLimit As Integer, ByVal pWarningThresholdWorst As Integer, ByVal pMode As AccountMode, ByVal pMaxPosition As Integer)
    Me.New()
    AccountID = pAccountID
    Name = pName
    AccountNumber = pAccountNumber
    Firm = pFirm
    WarningThresholdMargin = pWarningThresholdMargin
    WarningThresholdPL = pWarningThresholdPL
    WarningThresholdLossLimit = pWarningThresholdLossLimit
    WarningThresholdWorst = pWarningThresholdWorst
    Mode = pMode
    MaxPosition = pMaxPosition
  End Sub

  ''' <summary>
  ''' Also clears the inherited AccountID and AccountNumber, since no base reset is called here.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    AccountNumber = ""
    Name = ""
    Firm = ""
    WarningThresholdMargin = 0
    WarningThresholdPL = 0
    WarningThresholdLossLimit = 0
    WarningThresholdWorst = 0
    Mode = AccountMode.Unknown
    MaxPosition = 0
  End Sub

  ''' <summary>
  ''' Writes the inherited AccountID and AccountNumber itself, ahead of its own fields, rather than
  ''' calling a base writer; ReadFields must keep the same order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, AccountNumber)
    WriteShortString(w, Name)
    WriteShortString(w, Firm)
    Write7BitInt(w, WarningThresholdMargin)
    Write7BitInt(w, WarningThresholdPL)
    Write7BitInt(w, WarningThresholdLossLimit)
    Write7BitInt(w, WarningThresholdWorst)
    ' Mode goes out as its integer, so renumbering AccountMode changes what receivers decode.
    Write7BitInt(w, CInt(Mode))
    Write7BitInt(w, MaxPosition)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    AccountNumber = ReadShortString(r)
    Name = ReadShortString(r)
    Firm = ReadShortString(r)
    WarningThresholdMargin = Read7BitInt(r)
    WarningThresholdPL = Read7BitInt(r)
    WarningThresholdLossLimit = Read7BitInt(r)
    WarningThresholdWorst = Read7BitInt(r)
    ' An integer with no matching AccountMode member is kept unchanged and later prints as that
    ' number in the XML.
    Mode = CType(Read7BitInt(r), AccountMode)
    MaxPosition = Read7BitInt(r)
  End Sub

  ''' <summary>
  ''' Mode is saved by member name; the other fields are saved by value.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "AccountNumber", AccountNumber)
    SaveAttribute(node, "Name", Name)
    SaveAttribute(node, "Firm", Firm)
    SaveAttribute(node, "WarningThresholdMargin", WarningThresholdMargin)
    SaveAttribute(node, "WarningThresholdPL", WarningThresholdPL)
    SaveAttribute(node, "WarningThresholdLossLimit", WarningThresholdLossLimit)
    SaveAttribute(node, "WarningThresholdWorst", WarningThresholdWorst)
    SaveAttribute(node, "Mode", Mode.ToString)
    SaveAttribute(node, "MaxPosition", MaxPosition)
  End Sub

  ''' <summary>
  ''' Returns the fields serialized into a new memory stream.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the start of pbData; trailing bytes after MaxPosition are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Element name comes from MessageType, here rtdAccountDetails.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
