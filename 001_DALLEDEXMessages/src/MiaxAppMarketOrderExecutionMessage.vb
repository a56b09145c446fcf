' Describes one execution between a buy order and a sell order in an instrument. After the base
' header come both order IDs, the aggressor side, trade ID, correction number, price and size.
' ReadBytes mirrors WriteBytes field by field, and WriteXML saves every field as an attribute.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketOrderExecutionMessage
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger
    Public BuyOrderID As ULong
    Public SellOrderID As ULong
    Public AggressorSide As AggressorSide
    Public TradeID As ULong
    Public CorrectionNumber As Byte
    Public Price As Decimal
    Public Size As UInteger

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.OrderExecutionMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentID)
        ' Both order IDs are 8-byte unsigned values, with buy before sell. Swapping them here
        ' would need the same swap in ReadBytes.
        Writer.Write(Me.BuyOrderID)
        Writer.Write(Me.SellOrderID)
        Writer.Write(CByte(Me.AggressorSide))
        Writer.Write(Me.TradeID)
        Writer.Write(Me.CorrectionNumber)
        WritePrice9(Writer, Me.Price)
        Writer.Write(Me.Size)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
        Me.BuyOrderID = Reader.ReadUInt64()
        Me.SellOrderID = Reader.ReadUInt64()
        ' Any byte is accepted into the enum without validation.
        Me.AggressorSide = Reader.ReadByte()
        Me.TradeID = Reader.ReadUInt64()
        Me.CorrectionNumber = Reader.ReadByte()
        Me.Price = ReadPrice9(Reader)
        Me.Size = Reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
        XMLUtil.SaveAttribute(Root, "BuyOrderID", Me.BuyOrderID)
        XMLUtil.SaveAttribute(Root, "SellOrderID", Me.SellOrderID)
        ' AggressorSide is saved to XML as a number, not its enum name, unlike the enums in the
        ' trading-status and settlement messages.
        XMLUtil.SaveAttribute(Root, "AggressorSide", CByte(Me.AggressorSide))
        XMLUtil.SaveAttribute(Root, "TradeID", Me.TradeID)
        XMLUtil.SaveAttribute(Root, "CorrectionNumber", Me.CorrectionNumber)
        XMLUtil.SaveAttribute(Root, "Price", Me.Price)
        XMLUtil.SaveAttribute(Root, "Size", Me.Size)
    End Sub
End Class
