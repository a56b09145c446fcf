Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The accounts a user may use.
''' </summary>
Public Class MsgUserAccounts
  Inherits Message

  ''' <summary>
  ''' Current body version, sent with built messages and passed to the base beside the received
  ''' version when parsing.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public Username As String
  ''' <summary>
  ''' InitMessageData sets this to an empty list, so WriteFields can count it without first checking
  ''' for Nothing.
  ''' </summary>
  Public Accounts As List(Of String)

  Public Sub New()
    MyBase.New(MessageType.UserAccounts, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserAccounts, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Username = ""
    Accounts = New List(Of String)
  End Sub

  ''' <summary>
  ''' Wire order is UserID, Username, then the account list, and ReadFields mirrors it exactly. A
  ''' new field must go in at the same position in both methods.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, UserID)
    WriteShortString(w, Username)
    WriteStringList(w, Accounts)
  End Sub

  ''' <summary>
  ''' Accounts is reassigned to the list just read, replacing the old list rather than appending to
  ''' it.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    UserID = ReadShortString(r)
    Username = ReadShortString(r)
    Accounts = ReadStringList(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "Username", Username)
    ' Flattens the list into one attribute: {"A1","B2"} becomes "A1,B2", and an empty list gives
    ' an empty string.
    SaveAttribute(node, "Accounts", String.Join(",", Accounts))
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
