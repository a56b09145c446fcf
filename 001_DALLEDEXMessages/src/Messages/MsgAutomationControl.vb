Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Runs, pauses, stops or dismisses an automation task.
''' </summary>
Public Class MsgAutomationControl
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public AutomationID As String
  Public Time As Date
  ''' <summary>
  ''' None after reset. It is sent as its integer, so the receiving side must map numbers to the
  ''' same AutomationControl members.
  ''' </summary>
  Public Control As AutomationControl

  Public Sub New()
    MyBase.New(MessageType.AutomationControl, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AutomationControl, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    AutomationID = ""
    Time = Date.MinValue
    Control = AutomationControl.None
  End Sub

  ''' <summary>
  ''' Byte order is UserID, AutomationID, Time, Control. ReadFields repeats it exactly, and the enum
  ''' travels as a 7-bit int, not by name.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, UserID)
    WriteShortString(w, AutomationID)
    Write7BitDatetime(w, Time)
    Write7BitInt(w, CInt(Control))
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    UserID = ReadShortString(r)
    AutomationID = ReadShortString(r)
    Time = Read7BitDatetime(r)
    ' CType accepts any integer, so an unknown code gives an AutomationControl value with no named
    ' member instead of an error.
    Control = CType(Read7BitInt(r), AutomationControl)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "AutomationID", AutomationID)
    SaveAttribute(node, "Time", Time)
    ' In XML the control is written by name via ToString, e.g. None. A value with no named member
    ' shows as its number.
    SaveAttribute(node, "Control", Control.ToString)
  End Sub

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
  ''' Returns one element named after the message type, with four attributes and no XML declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
