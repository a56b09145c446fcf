' Reports one instrument's trading status and market state. After the base header come a 4-byte
' instrument ID and two single-byte enum values, read and written in the same order. XML shows
' both enums by name.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketInstrumentTradingStatusNotification
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger
    Public TradingStatus As TradingStatus
    Public MarketState As MarketState

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.InstrumentTradingStatusNotification
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentID)
        Writer.Write(CByte(Me.TradingStatus))
        Writer.Write(CByte(Me.MarketState))
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
        ' Each byte goes into its enum without validation, so an undefined value is kept and
        ' appears in XML as its number.
        Me.TradingStatus = Reader.ReadByte()
        Me.MarketState = Reader.ReadByte()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
        XMLUtil.SaveAttribute(Root, "TradingStatus", Me.TradingStatus.ToString)
        XMLUtil.SaveAttribute(Root, "MarketState", Me.MarketState.ToString)
    End Sub
End Class
