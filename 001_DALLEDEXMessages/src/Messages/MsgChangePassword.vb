Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgChangePassword
  Inherits Message

  ''' <summary>
  ''' Latest layout version this class writes. The first constructor tags new messages with it. The
  ''' second passes it to the base as the latest version, next to the version the received bytes
  ''' carry.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public Username As String
  Public Password As String
  Public NewPassword As String
  Public FirstLogin As Boolean
  Public AdditionalUser As Boolean
  Public APISystem As APISystem

  Public Sub New()
    MyBase.New(MessageType.changePassword, MessageCategory.Misc, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds a message from received bytes. piMessageVersion is the version those bytes were written
  ''' with, and it goes to the base together with this class's latest version.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.changePassword, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

    ''' <summary>
    ''' The bytes with the passwords hidden, for the connection log.
    ''' </summary>
    Public Overrides Function GetScrubbedBytes(ByVal pbData() As Byte) As Byte()
      ' Works on a separate instance parsed from pbData, so masking never changes this instance's
      ' fields.
      Dim loCopy As New MsgChangePassword(MessageVersion, pbData)
      ' With nothing to hide, the input array is returned as it is rather than rebuilt.
      If loCopy.Password = "" AndAlso loCopy.NewPassword = "" Then Return pbData
      ' Only non-empty passwords are replaced, so an empty field stays empty: with Password "abc"
      ' and NewPassword "", only Password becomes "***".
      If loCopy.Password <> "" Then loCopy.Password = "***"
      If loCopy.NewPassword <> "" Then loCopy.NewPassword = "***"
      loCopy.Unprepared()
      Return loCopy.Bytes
    End Function
  
  Protected Overrides Sub InitMessageData()
    UserID = ""
    Username = ""
    Password = ""
    NewPassword = ""
    FirstLogin = False
    AdditionalUser = False
    APISystem = APISystem.None
  End Sub

  ''' <summary>
  ''' Layout is four short strings, two booleans, then APISystem as a 7-bit integer of its numeric
  ''' value. ReadFields must read the same fields in the same order, or every later field shifts.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, UserID)
    WriteShortString(w, Username)
    WriteShortString(w, Password)
    WriteShortString(w, NewPassword)
    WriteBoolean(w, FirstLogin)
    WriteBoolean(w, AdditionalUser)
    Write7BitInt(w, CInt(APISystem))
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    UserID = ReadShortString(r)
    Username = ReadShortString(r)
    Password = ReadShortString(r)
    NewPassword = ReadShortString(r)
    FirstLogin = ReadBoolean(r)
    AdditionalUser = ReadBoolean(r)
    APISystem = CType(Read7BitInt(r), APISystem)
  End Sub

  ''' <summary>
  ''' Enums go into the XML by name, while the byte form stores their numbers.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "Username", Username)
    SaveAttribute(node, "Password", Password)
    SaveAttribute(node, "NewPassword", NewPassword)
    SaveAttribute(node, "FirstLogin", FirstLogin)
    SaveAttribute(node, "AdditionalUser", AdditionalUser)
    SaveAttribute(node, "APISystem", APISystem.ToString)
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

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
