' Reports the total volume of one instrument for a trade date. After the base fields the body is
' 10 bytes: a 2-byte day count since 1970, a 4-byte instrument id and a 4-byte volume. ReadBytes
' consumes them in the same order.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketTotalVolumeUpdate
    Inherits MiaxAppMarketBase

    Public TradeDate As DateTime
    Public InstrumentID As UInteger
    Public TotalVolume As UInteger

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Reader As BinaryReader)
        MyBase.New()
        Call ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        MyBase.MessageType = MarketMessageType.TotalVolumeUpdate
    End Sub

    Public Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)

        ' Stored as whole days since Epoch, so any time of day in TradeDate is lost and reads back
        ' as midnight.
        WriteTradeDate(Writer, TradeDate)
        Writer.Write(InstrumentID)
        Writer.Write(TotalVolume)

    End Sub

    Public Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)

        TradeDate = ReadTradeDate(Reader)
        InstrumentID = Reader.ReadUInt32
        TotalVolume = Reader.ReadUInt32

    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)

        ' The full DateTime is saved here, not the day count used on the wire.
        Call SaveAttribute(Root, "TradeDate", TradeDate)
        Call SaveAttribute(Root, "InstrumentID", InstrumentID)
        Call SaveAttribute(Root, "TotalVolume", TotalVolume)

    End Sub

End Class
