' Lists an account's back-office positions, each with market, side, volume, a tick count and an
' optional Price, as an AccountBOPosition message. Callers fill the list through Add and read it
' through Item, Count and GetEnumerator. InitMessageData creates the list and ParseMessageBytes
' replaces it. Version 2 appends a decimal-price block after the version 1 records, and the parser
' reads that block only for versions above 1.
Imports System.IO
Imports System.Xml

<Obsolete("Not needed when all servers are running 4.7.15", False)>
Public Class MsgAccountBOPosition
  Inherits Message

  Private Const mciMessageVersion As Short = 2
  '1=Original
  '2=Decimal prices
  Public AccountID As String
  ''' <summary>
  ''' Serialized as a flag just before the price block; nothing in this class derives it from the
  ''' prices, so it is written and read as given.
  ''' </summary>
  Public HasDecimalPrices As Boolean
  ''' <summary>
  ''' Holds only Position objects, because both Add overloads take or build one; Item casts each
  ''' element on the way out.
  ''' </summary>
  Private moPositions As ArrayList

  Public Class Position
    Public MarketID As String
    Public BuySell As BuySell
    Public Volume As Integer
    <Obsolete("Use Price Instead")> Public Ticks As Integer 'now obsolete because some markets have decimal prices
    ''' <summary>
    ''' Nothing when no price was given or when a version 1 payload was parsed.
    ''' </summary>
    Public Price As Nullable(Of Price)

    Public Sub New()

    End Sub

    Public Sub New(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal poPrice As Nullable(Of Price))
      Me.MarketID = psMarketID
      Me.BuySell = penBuySell
      Me.Volume = piVolume
      Me.Ticks = piTicks
      Me.Price = poPrice
    End Sub
  End Class

  Public Sub New()
    MyBase.New(MessageType.AccountBOPosition, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountBOPosition, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub


  Protected Overrides Sub InitMessageData()
    AccountID = ""
    moPositions = New ArrayList
  End Sub

  Public Sub Add(ByVal poPosition As Position)
    moPositions.Add(poPosition)
  End Sub

  Public Sub Add(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal poPrice As Nullable(Of Price))
    moPositions.Add(New Position(psMarketID, penBuySell, piVolume, piTicks, poPrice))
  End Sub


  Default Public ReadOnly Property Item(ByVal index As Integer) As Position
    Get
      Return CType(moPositions.Item(index), Position)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return moPositions.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    Dim loResults As System.Collections.IEnumerator
    loResults = moPositions.GetEnumerator()
    Return loResults
  End Function

  ''' <summary>
  ''' An out-of-range index is ignored rather than throwing.
  ''' </summary>
  Public Sub Remove(ByVal index As Integer)
    If index >= 0 AndAlso index < moPositions.Count Then
      moPositions.RemoveAt(index)
    End If
  End Sub

  Public Sub Clear()
    moPositions.Clear()
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMS As System.IO.MemoryStream
    Dim moWriter As System.IO.BinaryWriter

    'Create memory stream that we'll write data to
    moMS = New MemoryStream
    moWriter = New BinaryWriter(moMS, System.Text.Encoding.UTF8)

    WriteShortString(moWriter, AccountID)
    ' The count goes out as a fixed four-byte Int32, and so do Volume and Ticks, unlike the 7-bit
    ' helpers used in other messages.
    moWriter.Write(moPositions.Count)
    For Each loPosition As Position In moPositions
      WriteShortString(moWriter, loPosition.MarketID)
      ' BuySell is written through the Byte size of WriteInt, so its numeric value must fit in one
      ' byte.
      WriteInt(moWriter, CInt(loPosition.BuySell), IntSize.Byte)
      moWriter.Write(loPosition.Volume)
      moWriter.Write(loPosition.Ticks)
    Next
    WriteBoolean(moWriter, HasDecimalPrices)
    ' In a second pass the prices follow the flag, in record order; for example, two positions
    ' give account, count 2, record A, record B, flag, price A, price B.
    For Each loPosition As Position In moPositions
      WritePrice(moWriter, loPosition.Price)
    Next

    Return moMS.ToArray
  End Function


  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMS As System.IO.MemoryStream
    Dim moReader As System.IO.BinaryReader
    Dim liCount As Integer

    moMS = New System.IO.MemoryStream(pbData)
    moReader = New System.IO.BinaryReader(moMS, System.Text.Encoding.UTF8)

    ' A fresh list discards positions from any earlier parse or Add.
    moPositions = New ArrayList
    ' UCase normalizes the account, so "ab12" on the wire becomes "AB12".
    AccountID = UCase(ReadShortString(moReader))
    liCount = moReader.ReadInt32()
    For i As Integer = 0 To liCount - 1
      Dim loPosition As New Position
      loPosition.MarketID = ReadShortString(moReader)
      loPosition.BuySell = CType(ReadInt(moReader, IntSize.Byte), BuySell)
      loPosition.Volume = moReader.ReadInt32()
      loPosition.Ticks = moReader.ReadInt32()
      moPositions.Add(loPosition)
    Next
    ' Version 1 data ends after the records, so Price stays Nothing and HasDecimalPrices keeps its
    ' prior value.
    If MessageVersion > 1 Then
      HasDecimalPrices = ReadBoolean(moReader)
      For i As Integer = 0 To liCount - 1
        ' Prices match records by index, relying on the records just added at positions 0 to
        ' liCount - 1.
        Me.Item(i).Price = ReadPrice(moReader)
      Next
    End If
  End Sub


  Protected Overrides Function BuildMessageXML() As String
    Dim loMessage As New XmlDocument
    Dim loItem As XmlNode
    Dim loTrade As XmlNode

    loItem = loMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    loMessage.AppendChild(loItem)

    SaveAttribute(loItem, "AccountID", AccountID)
    SaveAttribute(loItem, "HasDecimalPrices", HasDecimalPrices)
    ' Count and Ticks are emitted as text alongside Price, so the XML shows both price forms.
    SaveAttribute(loItem, "Count", moPositions.Count.ToString())
    For Each loPosition As Position In moPositions
      loTrade = loMessage.CreateNode(XmlNodeType.Element, "Position", "")
      loItem.AppendChild(loTrade)
      SaveAttribute(loTrade, "MarketID", loPosition.MarketID)
      SaveAttribute(loTrade, "BuySell", loPosition.BuySell.ToString())
      SaveAttribute(loTrade, "Volume", loPosition.Volume.ToString())
      SaveAttribute(loTrade, "Ticks", loPosition.Ticks.ToString())
      SaveAttribute(loTrade, "Price", loPosition.Price)
    Next

    Return loItem.OuterXml
  End Function
End Class
