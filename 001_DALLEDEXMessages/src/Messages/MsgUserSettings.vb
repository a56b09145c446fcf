Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A user's saved settings: XML text and/or a zipped file.
''' </summary>
Public Class MsgUserSettings
  Inherits Message

  ''' <summary>
  ''' Body version used for new messages and passed to the base beside the received version when
  ''' parsing.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public Username As String
  Public Filename As String
  Public Settings As String
  ''' <summary>
  ''' InitMessageData sets an empty array rather than Nothing, so WriteByteArray gets an array on a
  ''' fresh message.
  ''' </summary>
  Public FileData As Byte()

  Public Sub New()
    MyBase.New(MessageType.UserSettings, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserSettings, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Username = ""
    Filename = ""
    Settings = ""
    FileData = New Byte() {}
  End Sub

  ''' <summary>
  ''' Four strings, then the byte array; ReadFields reads them in this order, with FileData last.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, UserID)
    WriteShortString(w, Username)
    WriteShortString(w, Filename)
    ' The settings text is written through WriteShortString, the same helper used for the
    ' identifiers.
    WriteShortString(w, Settings)
    WriteByteArray(w, FileData)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    UserID = ReadShortString(r)
    Username = ReadShortString(r)
    Filename = ReadShortString(r)
    Settings = ReadShortString(r)
    ' FileData is replaced by the array just read.
    FileData = ReadByteArray(r)
  End Sub

  ''' <summary>
  ''' FileData is left out of the XML form, so the XML view shows the names and the settings text
  ''' but not the file bytes.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "Username", Username)
    SaveAttribute(node, "Filename", Filename)
    SaveAttribute(node, "Settings", Settings)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Builds a UTF-8 reader over the received bytes and fills every body field from it.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns one element named UserSettings, with four attributes.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
