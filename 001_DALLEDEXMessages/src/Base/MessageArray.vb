Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Several messages in one frame: Int16 count, then for each message Int16 type, Int16 version,
''' Int32 length and its bytes.
''' </summary>
Public Class MessageArray
  Inherits Message
  Implements IEnumerable

  ''' <summary>
  ''' Holds a list of messages and serialises them as one body: a subclass's own fields first
  ''' through WriteFields and ReadFields, then an Int16 count and each message nested with its type,
  ''' version and length. Add, Remove and Clear call Unprepared, so the next Bytes read rebuilds the
  ''' body. Parsing a received body refills the list that InitMessageData has just created. The XML
  ''' is an element named for the message type, with any SaveXMLFields output and then each
  ''' message's own ToXML inside it.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Private moCol As List(Of Message)

  Public Sub New()
    MyBase.New(MessageType.MessageArray, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal poMessages As ICollection)
    Me.New()
    AddRange(poMessages)
  End Sub

  ''' <summary>
  ''' Builds a received array: the body is parsed with the layout of piMessageVersion, and the
  ''' cached bytes are kept as received.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MessageArray, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' For messages that carry a list of messages after their own fields.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The messages held, as a list.
  ''' </summary>
  Public ReadOnly Property List As List(Of Message)
    Get
      Return moCol
    End Get
  End Property

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
  End Sub

  ''' <summary>
  ''' The base constructors and the Bytes setter call this before parsing, so a parse always fills a
  ''' fresh list and never appends to old contents.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    moCol = New List(Of Message)
  End Sub

  Public Sub Add(ByVal poMessage As Message)
    If poMessage IsNot Nothing Then
      moCol.Add(poMessage)
      Unprepared()
    End If
  End Sub

  Public Sub AddRange(ByVal poMessages As IEnumerable)
    If poMessages Is Nothing Then Exit Sub
    For Each loItem As Object In poMessages
      ' TryCast turns any item that is not a Message into Nothing, and Add ignores Nothing, so
      ' such items are dropped.
      Add(TryCast(loItem, Message))
    Next
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return moCol.Count
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal index As Integer) As Message
    Get
      ' Reading an item does not call Unprepared, so a change to a nested message's fields shows
      ' in this array's Bytes only after Unprepared is called here.
      Return moCol(index)
    End Get
  End Property

  Public Sub Remove(ByVal index As Integer)
    moCol.RemoveAt(index)
    Unprepared()
  End Sub

  Public Sub Clear()
    moCol.Clear()
    Unprepared()
  End Sub

  Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return moCol.GetEnumerator
  End Function

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(loWriter)
    ' CShort throws OverflowException above 32767, so the list must stay within Int16 range.
    loWriter.Write(CShort(moCol.Count))
    For Each loMessage As Message In moCol
      WriteMessage(loWriter, loMessage)
    Next
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loReader As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(loReader)
    ' ReadFields must read exactly what WriteFields wrote, or the count is read from the wrong
    ' offset.
    Dim liCount As Integer = loReader.ReadInt16
    For i As Integer = 1 To liCount
      ' An unknown type gives Nothing and is skipped; its bytes have been read.
      Dim loMessage As Message = ReadMessage(loReader)
      If loMessage IsNot Nothing Then moCol.Add(loMessage)
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Dim lsb As New StringBuilder
    For Each loMessage As Message In moCol
      lsb.Append(loMessage.ToXML)
    Next
    AppendXML(node, lsb.ToString)
    Return node.OuterXml
  End Function
End Class
