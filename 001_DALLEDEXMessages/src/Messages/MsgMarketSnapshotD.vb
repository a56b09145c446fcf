Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The state of a market as a list of market messages (details, depth, trades, settlement...).
''' The list is written as in MessageArray: Int16 count, then each message.
''' </summary>
Public Class MsgMarketSnapshotD
  Inherits MsgMarketBase
  Implements IEnumerable

  ''' <summary>
  ''' Version this class writes; the byte constructor also passes the received version to the base.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Created empty by InitMessageData. It holds messages of any type, in the order they were added
  ''' or read.
  ''' </summary>
  Private moCol As List(Of Message)

  Public Sub New()
    MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The messages held, as a list.
  ''' </summary>
  Public ReadOnly Property List As List(Of Message)
    Get
      ' Returns the live list, so changes made through it bypass the Unprepared call that Add
      ' makes.
      Return moCol
    End Get
  End Property

  ''' <summary>
  ''' Nothing is ignored. Any other message is appended and Unprepared is called.
  ''' </summary>
  Public Sub Add(ByVal poMessage As Message)
    If poMessage IsNot Nothing Then
      moCol.Add(poMessage)
      Unprepared()
    End If
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return moCol.Count
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal index As Integer) As Message
    Get
      Return moCol(index)
    End Get
  End Property

  Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return moCol.GetEnumerator
  End Function

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    moCol = New List(Of Message)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    ' The count is an Int16, so more than 32767 messages makes CShort throw an OverflowException.
    w.Write(CShort(moCol.Count))
    For Each loMessage As Message In moCol
      WriteMessage(w, loMessage)
    Next
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    ' The count can exceed the messages kept, since unknown types are dropped; after three written
    ' with one unknown, Count is 2.
    Dim liCount As Integer = r.ReadInt16
    For i As Integer = 1 To liCount
      ' An unknown type gives Nothing and is skipped; its bytes have been read.
      Dim loMessage As Message = ReadMessage(r)
      If loMessage IsNot Nothing Then moCol.Add(loMessage)
    Next
  End Sub

  ''' <summary>
  ''' The MarketID and MarketIdent attributes sit on the outer element. Each held message's own
  ''' ToXML is appended inside it, in list order.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    Dim lsb As New StringBuilder
    For Each loMessage As Message In moCol
      lsb.Append(loMessage.ToXML)
    Next
    AppendXML(node, lsb.ToString)
    Return node.OuterXml
  End Function

End Class
