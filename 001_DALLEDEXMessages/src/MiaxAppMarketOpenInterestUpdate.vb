' Carries the open-interest quantity for one instrument on one trade date. After the base header
' it stores the trade date, the instrument ID and the quantity, and the date is encoded by the
' shared trade-date helpers rather than as a raw DateTime.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketOpenInterestUpdate
    Inherits MiaxAppMarketBase

    Public TradeDate As DateTime
    Public InstrumentID As UInteger
    Public OpenInterestQuantity As UInteger

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.OpenInterestUpdate
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        ' Unlike most market messages, the date comes before InstrumentID, so ReadBytes must read
        ' it first and the field offsets differ from those messages.
        WriteTradeDate(Writer, Me.TradeDate)
        Writer.Write(Me.InstrumentID)
        Writer.Write(Me.OpenInterestQuantity)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.TradeDate = ReadTradeDate(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
        Me.OpenInterestQuantity = Reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
        XMLUtil.SaveAttribute(Root, "OpenInterestQuantity", Me.OpenInterestQuantity)
    End Sub
End Class
