Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Account details with the account number.
''' </summary>
Public Class MsgAccountDetails2
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  Public Account As String
  ''' <summary>
  ''' This is a whole nested message, carried inside this one's body.
  ''' </summary>
  Public Details As MsgAccountDetails

  Public Sub New()
    MyBase.New(MessageType.AccountDetails2, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountDetails2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
    Account = ""
    ' Details is Nothing until set. It is still written through WriteMessage when Nothing.
    Details = Nothing
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, Account)
    ' WriteMessage writes the nested message with its own type and version, which is what lets
    ' ReadFields rebuild it with ReadMessage.
    WriteMessage(w, Details)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    Account = ReadShortString(r)
    ' TryCast yields Nothing when ReadMessage returns Nothing, or returns a message that is not
    ' MsgAccountDetails.
    Details = TryCast(ReadMessage(r), MsgAccountDetails)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "Account", Account)
    ' The nested message's own XML is appended under this element. It appears only when Details is
    ' set.
    If Details IsNot Nothing Then AppendXML(node, Details.ToXML)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reading consumes the two strings and then the nested message, in the order WriteFields wrote
  ''' them.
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
