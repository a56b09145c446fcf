' Lists an account's back-office positions with a non-nullable Price and no tick count, as an
' AccountBOPositionD message at version 1. Callers add positions through Add and read them through
' Item, Count and GetEnumerator; the list is typed, so no casts are needed. The count, the volumes
' and the prices go through the 7-bit helpers, and the parser reads the same sequence with no
' branch on the received version.
Imports System.IO
Imports System.Xml

Public Class MsgAccountBOPositionD
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public AccountID As String
    ''' <summary>
    ''' Created in InitMessageData and replaced by ParseMessageBytes; there is no Remove or Clear,
    ''' so the list only grows between parses.
    ''' </summary>
    Private moPositions As List(Of Position)

    Public Class Position
        Public MarketID As String
        Public BuySell As BuySell
        Public Volume As Integer
        ''' <summary>
        ''' Price is a structure with no Nothing state, so a Position made with the empty
        ''' constructor carries Price's default value.
        ''' </summary>
        Public Price As Price

        Public Sub New()

        End Sub

        Public Sub New(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal poPrice As Price)
            Me.MarketID = psMarketID
            Me.BuySell = penBuySell
            Me.Volume = piVolume
            Me.Price = poPrice
        End Sub
    End Class

    Public Sub New()
        MyBase.New(MessageType.AccountBOPositionD, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountBOPositionD, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub


    Protected Overrides Sub InitMessageData()
        AccountID = ""
        moPositions = New List(Of Position)
    End Sub

    Public Sub Add(ByVal poPosition As Position)
        moPositions.Add(poPosition)
    End Sub

    Public Sub Add(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal poPrice As Price)
        moPositions.Add(New Position(psMarketID, penBuySell, piVolume, poPrice))
    End Sub


    Default Public ReadOnly Property Item(ByVal index As Integer) As Position
        Get
            Return moPositions.Item(index)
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

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMS As System.IO.MemoryStream
        Dim moWriter As System.IO.BinaryWriter

        'Create memory stream that we'll write data to
        moMS = New MemoryStream
        moWriter = New BinaryWriter(moMS, System.Text.Encoding.UTF8)

        WriteShortString(moWriter, AccountID)
        ' The count comes before the records so the parser knows how many to read; a count that
        ' disagrees with the records would misalign everything after it.
        Write7BitInt(moWriter, moPositions.Count)
        For Each loPosition As Position In moPositions
            WriteShortString(moWriter, loPosition.MarketID)
            ' BuySell goes out at byte size and is read back through ReadInt with the same size,
            ' then cast to BuySell.
            WriteInt(moWriter, CInt(loPosition.BuySell), IntSize.Byte)
            Write7BitInt(moWriter, loPosition.Volume)
            Write7BitPrice(moWriter, loPosition.Price)
        Next

        Return moMS.ToArray
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMS As System.IO.MemoryStream
        Dim moReader As System.IO.BinaryReader
        Dim liCount As Integer

        moMS = New System.IO.MemoryStream(pbData)
        moReader = New System.IO.BinaryReader(moMS, System.Text.Encoding.UTF8)

        moPositions = New List(Of Position)
        ' The account is upper-cased on read, so the parsed value can differ from what was
        ' written.
        AccountID = UCase(ReadShortString(moReader))
        ' The count is 7-bit here but a fixed Int32 in MsgAccountBOPosition, so neither layout can
        ' be read with the other's parser.
        liCount = Read7BitInt(moReader)
        For i As Integer = 0 To liCount - 1
            Dim loPosition As New Position
            loPosition.MarketID = ReadShortString(moReader)
            loPosition.BuySell = CType(ReadInt(moReader, IntSize.Byte), BuySell)
            loPosition.Volume = Read7BitInt(moReader)
            loPosition.Price = Read7BitPrice(moReader)
            moPositions.Add(loPosition)
        Next
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim loMessage As New XmlDocument
        Dim loItem As XmlNode
        Dim loTrade As XmlNode

        loItem = loMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loMessage.AppendChild(loItem)

        SaveAttribute(loItem, "AccountID", AccountID)
        ' Count is passed as an Integer here rather than as text, so it is formatted by a
        ' different SaveAttribute overload.
        SaveAttribute(loItem, "Count", moPositions.Count)
        For Each loPosition As Position In moPositions
            loTrade = loMessage.CreateNode(XmlNodeType.Element, "Position", "")
            loItem.AppendChild(loTrade)
            SaveAttribute(loTrade, "MarketID", loPosition.MarketID)
            SaveAttribute(loTrade, "BuySell", loPosition.BuySell.ToString())
            SaveAttribute(loTrade, "Volume", loPosition.Volume.ToString())
            ' Only Price is emitted for each position; there is no Ticks attribute, unlike in the
            ' older position message.
            SaveAttribute(loTrade, "Price", loPosition.Price)
        Next

        Return loItem.OuterXml
    End Function
End Class
