Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The answer to an account request that found no single account.
''' </summary>
Public Class MsgRTDAccountDetailsResponse
  Inherits MsgRTDAccountBase

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Free text explaining the outcome; sent after the two account keys.
  ''' </summary>
  Public Text As String

  Public Sub New()
    MyBase.New(MessageType.rtdAccountDetailsResponse, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.rtdAccountDetailsResponse, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Sets the keys and the text after Me.New() has set type, category and version.
  ''' </summary>
  Public Sub New(ByVal pAccountID As String, ByVal pAccountNumber As String, ByVal pText As String)
    Me.New()
    AccountID = pAccountID
    AccountNumber = pAccountNumber
    Text = pText
  End Sub

  ''' <summary>
  ''' Resets the inherited keys as well as Text, since no base reset is called.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    AccountNumber = ""
    Text = ""
  End Sub

  ''' <summary>
  ''' Wire order is AccountID, AccountNumber, Text; ReadFields must match it.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, AccountNumber)
    WriteShortString(w, Text)
  End Sub

  ''' <summary>
  ''' Reads the three strings in write order; a message holding only the keys would run out of data
  ''' at Text.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    AccountNumber = ReadShortString(r)
    Text = ReadShortString(r)
  End Sub

  ''' <summary>
  ''' Text is saved as an attribute, so it ends up escaped inside the element markup.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "AccountNumber", AccountNumber)
    SaveAttribute(node, "Text", Text)
  End Sub

  ''' <summary>
  ''' Serializes the three strings into a new memory stream.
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
  ''' Root element is named rtdAccountDetailsResponse.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
