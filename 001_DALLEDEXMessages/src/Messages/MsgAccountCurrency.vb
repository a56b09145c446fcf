Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A currency and its rate to the base currency.
''' </summary>
Public Class MsgAccountCurrency
  Inherits Message

  ''' <summary>
  ''' Passed to Message as the latest version, next to the version the received bytes were written
  ''' with.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Currency As String
  ''' <summary>
  ''' Rate converts this currency to the base currency. ImportFactor is carried alongside it, with
  ''' the same decimal encoding.
  ''' </summary>
  Public Rate As Decimal
  Public ImportFactor As Decimal

  Public Sub New()
    MyBase.New(MessageType.AccountCurrency, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountCurrency, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Defaults are an empty currency code and zero for both factors.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Currency = ""
    Rate = 0D
    ImportFactor = 0D
  End Sub

  ''' <summary>
  ''' The field order here is the wire format that ReadFields reads back. Changing either method
  ''' alone breaks parsing.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, Currency)
    Write7BitDecimal(w, Rate)
    Write7BitDecimal(w, ImportFactor)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Currency = ReadShortString(r)
    Rate = Read7BitDecimal(r)
    ImportFactor = Read7BitDecimal(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Currency", Currency)
    SaveAttribute(node, "Rate", Rate)
    SaveAttribute(node, "ImportFactor", ImportFactor)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Fields are read from the start of pbData, and any trailing bytes are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The element is named after MessageType, and each field becomes an attribute through
  ''' SaveXMLFields.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
