' Carries a settlement price for one instrument and trade date, plus two single-byte enum fields.
' Both WriteBytes and ReadBytes follow the base header with the trade date, instrument ID, Price9
' price, type byte and method byte, in that order.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketSettlementPriceUpdate
    Inherits MiaxAppMarketBase

    Public TradeDate As DateTime
    Public InstrumentID As UInteger
    Public SettlementPrice As Decimal
    Public SettlementPriceType As SettlementPriceType
    Public SettlementPriceTypeCalcMethod As SettlementPriceTypeCalcMethod

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.SettlementPriceUpdate
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        ' As in the open-interest message, the date is the first body field, ahead of
        ' InstrumentID.
        WriteTradeDate(Writer, Me.TradeDate)
        Writer.Write(Me.InstrumentID)
        WritePrice9(Writer, Me.SettlementPrice)
        Writer.Write(CByte(Me.SettlementPriceType))
        Writer.Write(CByte(Me.SettlementPriceTypeCalcMethod))
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.TradeDate = ReadTradeDate(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
        Me.SettlementPrice = ReadPrice9(Reader)
        ' Each enum takes the raw byte without a range check. WriteXML then shows it by name, or
        ' as a number if it is undefined.
        Me.SettlementPriceType = Reader.ReadByte()
        Me.SettlementPriceTypeCalcMethod = Reader.ReadByte()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
        XMLUtil.SaveAttribute(Root, "SettlementPrice", Me.SettlementPrice)
        XMLUtil.SaveAttribute(Root, "SettlementPriceType", Me.SettlementPriceType.ToString)
        XMLUtil.SaveAttribute(Root, "SettlementPriceTypeCalcMethod", Me.SettlementPriceTypeCalcMethod.ToString)
    End Sub
End Class
