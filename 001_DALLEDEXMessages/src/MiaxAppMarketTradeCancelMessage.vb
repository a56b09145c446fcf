' Describes a cancelled trade: its date, instrument, trade id, correction number, price and size.
' After the base fields the body is 27 bytes: a 2-byte day count, a 4-byte instrument id, an
' 8-byte trade id, a 1-byte correction number, an 8-byte Price9 price and a 4-byte size.
' WriteBytes, ReadBytes and WriteXML all walk the fields in this order.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketTradeCancelMessage
    Inherits MiaxAppMarketBase

    Public TradeDate As DateTime
    Public InstrumentId As UInteger
    Public TradeId As ULong
    Public CorrectionNumber As Byte
    Public Price As Decimal
    Public Size As UInteger

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Reader As BinaryReader)
        MyBase.New()
        Call ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        MyBase.MessageType = MarketMessageType.TradeCancelMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)

        WriteTradeDate(Writer, TradeDate)
        Writer.Write(InstrumentId)
        ' Eight bytes, the only 64-bit integer in this body.
        Writer.Write(TradeId)
        Writer.Write(CorrectionNumber)
        ' The price times 10^9, so 101.75 is written as 101,750,000,000 and is read back through
        ' ReadPrice9.
        WritePrice9(Writer, Price)
        Writer.Write(Size)
    End Sub

    Public Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)

        TradeDate = ReadTradeDate(Reader)
        InstrumentId = Reader.ReadUInt32
        TradeId = Reader.ReadUInt64
        ' A single byte, so values run from 0 to 255.
        CorrectionNumber = Reader.ReadByte
        Price = ReadPrice9(Reader)
        Size = Reader.ReadUInt32
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)

        Call SaveAttribute(Root, "TradeDate", TradeDate)
        Call SaveAttribute(Root, "InstrumentId", InstrumentId)
        Call SaveAttribute(Root, "TradeId", TradeId)
        Call SaveAttribute(Root, "CorrectionNumber", CorrectionNumber)
        Call SaveAttribute(Root, "Price", Price)
        Call SaveAttribute(Root, "Size", Size)
    End Sub

End Class
